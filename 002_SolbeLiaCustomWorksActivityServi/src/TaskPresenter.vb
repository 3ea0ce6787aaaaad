' Wraps one ActivityTask for data binding, so that setting its state raises change notification,
' and keeps an observable list of messages that starts with the task's state at construction.
Imports SolbeLia.Interfaces.Application


<CLSCompliant(False)>
Public Class TaskPresenter
    Inherits Library.PresenterBase


    Private _task As ActivityTask
    Private _messages As New Collections.ObjectModel.ObservableCollection(Of String)

    Friend Sub New(ByVal serviceContainer As IServiceContainer, ByVal task As ActivityTask)
        MyBase.New(serviceContainer)
        _task = task
        ' Records the state only as it was at construction; setting State later adds no message.
        Messages.Add($"Task is {task.State.ToString}")
    End Sub
    Public ReadOnly Property Task As ActivityTask
        Get
            Return _task
        End Get
    End Property
    Public Property State As ActivityState
        Get
            Return _task.State
        End Get
        Set(value As ActivityState)
            _task.State = value
            ' This presenter raises no notification for state changes made directly on Task.
            OnPropertyChanged(New ComponentModel.PropertyChangedEventArgs(NameOf(State)))
        End Set
    End Property

    Public ReadOnly Property Messages As Collections.ObjectModel.ObservableCollection(Of String)
        Get
            Return _messages
        End Get
    End Property

End Class
