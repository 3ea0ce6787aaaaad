Imports System.Collections.Concurrent
Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading

''' <summary>
''' Receives the activities that the PDM add-ins send to 127.0.0.1, at the port in value "Port"
''' under RegistryHelper.SERVICE_SUB_KEY_NAME or else at DefaultPort, and processes them one at
''' a time on a thread of its own. A connection brings one activity, the profile's path and the
''' document's path on a line each, and gets back the activity's id on a line.
''' </summary>
Public Class WorkflowActivityService
    Implements IDisposable

    Public Const DefaultPort As Integer = 8731

    Public Event ProcessingActivityStarted As EventHandler(Of ActivityEventArgs)
    Public Event ProcessingActivityCompleted As EventHandler(Of ActivityEventArgs)
    Public Event ProcessingActivityFailed As EventHandler(Of ActivityEventArgs)
    Public Event ProfileLoaded As EventHandler(Of ActivityEventArgs)

    Private ReadOnly _listener As TcpListener
    Private ReadOnly _tasks As New List(Of ActivityTask)
    Private ReadOnly _queue As New BlockingCollection(Of ActivityTask)
    Private ReadOnly _cancellation As New CancellationTokenSource
    Private _listenerThread As Thread
    Private _processingThread As Thread

    Public Sub New()
        _listener = New TcpListener(IPAddress.Loopback, ReadPort())
    End Sub

    Private Shared Function ReadPort() As Integer
        Try
            Using key As Microsoft.Win32.RegistryKey = RegistryHelper.GetRegistryKey(RegistryHelper.SERVICE_SUB_KEY_NAME)
                Return Integer.Parse(RegistryHelper.ReadRegistryValue(key, "Port"))
            End Using
        Catch ex As RegistryHelperException
            Return DefaultPort
        End Try
    End Function

    ''' <summary>
    ''' Every task received so far, in the order of arrival.
    ''' </summary>
    Public ReadOnly Property Tasks As ActivityTask()
        Get
            SyncLock _tasks
                Return _tasks.ToArray()
            End SyncLock
        End Get
    End Property

    Public Sub Start()
        _listener.Start()
        _listenerThread = New Thread(AddressOf Listen) With {.IsBackground = True}
        _listenerThread.Start()
        _processingThread = New Thread(AddressOf ProcessQueue) With {.IsBackground = True}
        _processingThread.Start()
    End Sub

    ''' <summary>
    ''' Stops listening, and processing once the current task is done; queued tasks stay queued.
    ''' </summary>
    Public Sub Terminate()
        _listener.Stop()
        _cancellation.Cancel()
        _listenerThread.Join()
        _processingThread.Join()
    End Sub

    Private Sub Listen()
        Try
            While True
                Using client As TcpClient = _listener.AcceptTcpClient()
                    Try
                        Receive(client.GetStream())
                    Catch ex As IOException
                        Trace.TraceError("Failed to receive an activity: {0}", ex.Message)
                    End Try
                End Using
            End While
        Catch ex As SocketException
            ' Terminate stopped the listener.
        End Try
    End Sub

    Private Sub Receive(ByVal stream As NetworkStream)
        Dim reader As New StreamReader(stream)
        Dim task As New ActivityTask(_tasks.Count + 1, reader.ReadLine(), reader.ReadLine())
        SyncLock _tasks
            _tasks.Add(task)
        End SyncLock
        _queue.Add(task)
        Dim writer As New StreamWriter(stream)
        writer.WriteLine(task.Id)
        writer.Flush()
    End Sub

    Private Sub ProcessQueue()
        Try
            For Each task As ActivityTask In _queue.GetConsumingEnumerable(_cancellation.Token)
                Process(task)
            Next
        Catch ex As OperationCanceledException
            ' Terminate cancelled the processing.
        End Try
    End Sub

    ''' <summary>
    ''' Loads the task's profile and builds its features into the document's folder.
    ''' </summary>
    Private Sub Process(ByVal task As ActivityTask)
        task.State = ActivityState.Processing
        RaiseEvent ProcessingActivityStarted(Me, New ActivityEventArgs(task))
        Try
            Dim profile As CustomWorks.Profile = CustomWorks.Profile.Load(task.ProfilePath)
            RaiseEvent ProfileLoaded(Me, New ActivityEventArgs(task))
            profile.BuildFeatures(Path.GetDirectoryName(task.DocumentPath))
        Catch ex As Exception
            Trace.TraceError("Processing activity {0} failed: {1}", task.Id, ex.Message)
            task.State = ActivityState.Failed
            RaiseEvent ProcessingActivityFailed(Me, New ActivityEventArgs(task))
            Return
        End Try
        task.State = ActivityState.Completed
        RaiseEvent ProcessingActivityCompleted(Me, New ActivityEventArgs(task))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        _queue.Dispose()
        _cancellation.Dispose()
    End Sub

End Class
