Imports System.Threading
Imports SolbeLia.Interfaces.Application
Imports SolbeLia.Library.Application
Imports SolbeLia.Wpf

Namespace ProfileEditor

    ''' <summary>
    ''' The profile editor that a host program runs. The host hands it the factories and the
    ''' image resource through GetService; the editor shows one main user interface and edits one
    ''' profile in the ProfileEditor mode.
    ''' </summary>
    Public Class Application

        Private ReadOnly _host As IApplicationHost
        Private ReadOnly _tasks As New Queue(Of Action)
        Private ReadOnly _cancellation As New CancellationTokenSource
        Private _userInterfaceFactory As UserInterfaceFactory
        Private _viewFactory As ViewFactory
        Private _modeFactory As ModeFactory

        Public Sub New(ByVal host As IApplicationHost)
            _host = host
        End Sub

        Public Property ActiveMode As Mode
        Public Property MainUserInterface As IUserInterface

        Public Shared Sub InitializeUsageProxy()
            CustomWorks.Application.InitializeUsageProxy("ProfileEditor", GetType(Application).Assembly.GetName().Version, Nothing, Nothing)
        End Sub

        Public Shared Sub TerminateUsageProxy()
            CustomWorks.Application.TerminateUsageProxy()
        End Sub

        Public Sub InitializeServices()
            _userInterfaceFactory = _host.GetService(Of UserInterfaceFactory)()
            _viewFactory = _host.GetService(Of ViewFactory)()
            _modeFactory = _host.GetService(Of ModeFactory)()
        End Sub

        ''' <summary>
        ''' Creates the main user interface, and shows it unless the host runs as a console.
        ''' </summary>
        Public Sub InitializeApplication()
            MainUserInterface = _userInterfaceFactory.CreateUserInterface(_host.GetService(Of ImageResource)())
            If _host.HostType <> ApplicationHostType.Console Then
                CType(MainUserInterface, System.Windows.Window).Show()
            End If
        End Sub

        ''' <summary>
        ''' Edits the profile at path, or a new profile for an empty path.
        ''' </summary>
        Public Sub ActivateProfileEditorMode(ByVal path As String)
            ActiveMode = _modeFactory.CreateMode("ProfileEditor", path)
            CType(MainUserInterface, System.Windows.Window).Content = _viewFactory.CreateView(ActiveMode)
            MainUserInterface.Header = String.Format("Profile Editor - {0}", If(String.IsNullOrEmpty(path), "New profile", path))
        End Sub

        ''' <summary>
        ''' Queues a task for RunPendingTasks. A cancellable task's token is cancelled by
        ''' TerminateApplication. When it throws, failed gets the exception if given, else it
        ''' is thrown on; completed runs after it succeeds.
        ''' </summary>
        Public Sub EnqueueTask(ByVal task As Action(Of CancellationToken), ByVal name As String, ByVal completed As Action, ByVal failed As Action(Of Exception), ByVal cancellable As Boolean)
            Dim token As CancellationToken = If(cancellable, _cancellation.Token, CancellationToken.None)
            _tasks.Enqueue(Sub()
                               Trace.TraceInformation("Running task {0}.", name)
                               Try
                                   task(token)
                               Catch ex As Exception When failed IsNot Nothing
                                   failed(ex)
                                   Return
                               End Try
                               If completed IsNot Nothing Then
                                   completed()
                               End If
                           End Sub)
        End Sub

        ''' <summary>
        ''' Runs the queued tasks in order on the calling thread.
        ''' </summary>
        Public Sub RunPendingTasks()
            While _tasks.Count > 0
                _tasks.Dequeue().Invoke()
            End While
        End Sub

        Public Sub TerminateApplication()
            _cancellation.Cancel()
            If MainUserInterface IsNot Nothing Then
                CType(MainUserInterface, System.Windows.Window).Close()
            End If
        End Sub

        Public Sub TerminateServices()
            _userInterfaceFactory = Nothing
            _viewFactory = Nothing
            _modeFactory = Nothing
        End Sub

    End Class

End Namespace
