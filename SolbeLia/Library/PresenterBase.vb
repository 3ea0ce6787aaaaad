Imports System.ComponentModel
Imports SolbeLia.Interfaces.Application

Namespace Library

    ''' <summary>
    ''' Base of presenters: change notification for the views' bindings, and the services that
    ''' the presenter may use.
    ''' </summary>
    Public MustInherit Class PresenterBase
        Implements IPresenter, INotifyPropertyChanged

        Protected Sub New(ByVal serviceContainer As IServiceContainer)
            Me.ServiceContainer = serviceContainer
        End Sub

        Protected ReadOnly Property ServiceContainer As IServiceContainer

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
            RaiseEvent PropertyChanged(Me, e)
        End Sub

    End Class

End Namespace
