Imports System.ComponentModel
Imports SolbeLia.Interfaces.Application

Namespace Library

    ''' <summary>
    ''' Base of presenters: change notification for the views' bindings. The service container is
    ''' part of every presenter's construction; no presenter here uses a service yet, so it is not
    ''' kept.
    ''' </summary>
    Public MustInherit Class PresenterBase
        Implements INotifyPropertyChanged

        Protected Sub New(ByVal serviceContainer As IServiceContainer)
        End Sub

        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        Protected Sub OnPropertyChanged(ByVal e As PropertyChangedEventArgs)
            RaiseEvent PropertyChanged(Me, e)
        End Sub

    End Class

End Namespace
