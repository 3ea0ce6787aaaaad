Imports System.Collections.ObjectModel

''' <summary>
''' Lists the service's tasks. The service's events, raised on its own thread, update them on the
''' UI thread through TaskPresenter.State, which notifies the list.
''' </summary>
Public Class LocalQueueDialog

    ''' <summary>
    ''' The service whose Tasks snapshot seeds the list and fills in late tasks, and whose three
    ''' events are unsubscribed again when the dialog closes.
    ''' </summary>
    Private ReadOnly _service As WorkflowActivityService
    ''' <summary>
    ''' Holds one presenter per task, found by Task.Id. It is changed only in the constructor and
    ''' inside the dispatcher callback, so always on the UI thread, and the list view sees each
    ''' addition.
    ''' </summary>
    Private ReadOnly _presenters As New ObservableCollection(Of TaskPresenter)

    Public Sub New(ByVal service As WorkflowActivityService)
        InitializeComponent()
        _service = service
        ' Tasks returns a copy taken under the service's lock, so tasks received after this point
        ' are not in it.
        For Each task As ActivityTask In service.Tasks
            _presenters.Add(New TaskPresenter(Nothing, task))
        Next
        TasksListView.ItemsSource = _presenters
        AddHandler service.ProcessingActivityStarted, AddressOf Service_ProcessingActivityStarted
        AddHandler service.ProcessingActivityCompleted, AddressOf Service_ProcessingActivityCompleted
        AddHandler service.ProcessingActivityFailed, AddressOf Service_ProcessingActivityFailed
    End Sub

    Private Sub Service_ProcessingActivityStarted(ByVal sender As Object, ByVal e As ActivityEventArgs)
        UpdateState(e.Id, ActivityState.Processing)
    End Sub

    Private Sub Service_ProcessingActivityCompleted(ByVal sender As Object, ByVal e As ActivityEventArgs)
        UpdateState(e.Id, ActivityState.Completed)
    End Sub

    Private Sub Service_ProcessingActivityFailed(ByVal sender As Object, ByVal e As ActivityEventArgs)
        UpdateState(e.Id, ActivityState.Failed)
    End Sub

    ''' <summary>
    ''' A task that arrived after the dialog opened gets its presenter here.
    ''' </summary>
    Private Sub UpdateState(ByVal id As Integer, ByVal state As ActivityState)
        ' The events are raised on the service's processing thread. BeginInvoke queues the lookup
        ' and change on the dialog's dispatcher without making that thread wait.
        Dispatcher.BeginInvoke(Sub()
                                   Dim presenter As TaskPresenter = _presenters.FirstOrDefault(Function(p) p.Task.Id = id)
                                   If presenter Is Nothing Then
                                       ' First finds the task because Receive adds a task to the
                                       ' service's list before queuing it, so any task that raises
                                       ' an event is already there.
                                       presenter = New TaskPresenter(Nothing, _service.Tasks.First(Function(t) t.Id = id))
                                       _presenters.Add(presenter)
                                   End If
                                   presenter.State = state
                               End Sub)
    End Sub

    ''' <summary>
    ''' Removing the handlers drops the service's references to this dialog, so later events no
    ''' longer update a closed window.
    ''' </summary>
    Private Sub LocalQueueDialog_Closed(ByVal sender As Object, ByVal e As EventArgs) Handles Me.Closed
        RemoveHandler _service.ProcessingActivityStarted, AddressOf Service_ProcessingActivityStarted
        RemoveHandler _service.ProcessingActivityCompleted, AddressOf Service_ProcessingActivityCompleted
        RemoveHandler _service.ProcessingActivityFailed, AddressOf Service_ProcessingActivityFailed
    End Sub

End Class
