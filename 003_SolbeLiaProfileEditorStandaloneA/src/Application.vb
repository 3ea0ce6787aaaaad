' Hosts the profile editor as a WPF application. On startup it opens a diagnostics trace, applies
' the theme, starts usage recording, creates the editor with this object as its host, and then
' acts on the command-line arguments. Interactive paths end by adopting the editor's main user
' interface, whose Terminated event shuts the application down. Batch commands do their work and
' call Shutdown with an exit code. As host, it builds the factories and services that GetService
' hands out, and Application_Exit undoes startup in roughly reverse order.
Imports SolbeLia.Library
Imports SolbeLia.Interfaces.Application
Imports SolbeLia.ProfileEditor
Imports SolbeLia.Wpf
Imports SolbeLia.Library.Application
Imports Xceed.Wpf.DataGrid
Imports System.Windows

Partial Public Class Application
    Implements IApplicationHost

#Region " Declarations "

    ''' <summary>
    ''' Created first in Application_Startup and disposed last in Application_Exit, so the trace
    ''' covers the whole run.
    ''' </summary>
    Private _diagnosticsService As DiagnosticsService
    Private _profileEditor As ProfileEditor.Application
    ''' <summary>
    ''' Declared WithEvents, so assigning it at the end of startup hooks Terminated, which shuts the
    ''' application down. Batch commands return before that assignment and never hook it.
    ''' </summary>
    Private WithEvents _mainUserInterface As IUserInterface
    ''' <summary>
    ''' Usage state object built from the application version at startup. It is the first thing
    ''' disposed at exit.
    ''' </summary>
    Private _state As IDisposable
    Private _userInterfaceFactory As UserInterfaceFactory
    Private _viewFactory As ViewFactory
    Private _modeFactory As ModeFactory
    Private _services As Services
    Private _imageResource As Library.Application.ImageResource
    ''' <summary>
    ''' Reported through HostType. It stays Standalone except under -BuildFeatures, which switches
    ''' it to Console before the editor initializes.
    ''' </summary>
    Private _hostType As Interfaces.Application.ApplicationHostType = Interfaces.Application.ApplicationHostType.Standalone

#End Region

    Public ReadOnly Property ProfileEditor() As ProfileEditor.Application
        Get
            Return Me._profileEditor
        End Get
    End Property

    Public ReadOnly Property MainUserInterface() As Interfaces.Application.IUserInterface
        Get
            Return Me._mainUserInterface
        End Get
    End Property

    ''' <summary>
    ''' Sets the data grid license before calling the base method, because MyBase.OnStartup raises
    ''' Startup and so runs Application_Startup, where grids can be created.
    ''' </summary>
    Protected Overrides Sub OnStartup(ByVal e As StartupEventArgs)
        Licenser.LicenseKey = "XCEED-DATAGRID-LICENSE-KEY"
        MyBase.OnStartup(e)
    End Sub

    Private Sub Application_Startup(ByVal sender As Object, ByVal e As System.Windows.StartupEventArgs) Handles Me.Startup

        ' Any exception escaping the steps below is recorded, shown in a message box, and ends the
        ' application with exit code -1.
        Try
            ' Start trace so as to be able to trace all errors
            Try
                Me._diagnosticsService = New DiagnosticsService("SOFTWARE\CadWorks Software\CustomWorks 6\General", "ProfileEditorTrace.log")
                Me._diagnosticsService.BeginTrace()

            Catch ex As TraceHelperException
                System.Windows.MessageBox.Show(ex.Message)
            Catch ex As Exception
                System.Windows.MessageBox.Show("Failed to start trace writer:" & System.Environment.NewLine & ex.Message)
            End Try

            ' Define the application theme
            Call ApplicationTheme.DefineApplicationTheme()

            ' Initialize usage recorder proxy
            SolbeLia.ProfileEditor.Application.InitializeUsageProxy()

            ' Define usage state
            Me._state = New SolbeLia.ProfileEditor.UsageProxy.ProfileEditor.StandaloneApplication(My.Application.Info.Version.ToString)

            ' Initialize profile editor
            Me._profileEditor = New ProfileEditor.Application(Me)
            ' InitializeServices reads _profileEditor, so the editor must be constructed first.
            ' The host's factories and services then exist before the editor initializes its own.
            Me.InitializeServices()
            Me._profileEditor.InitializeServices()
            SolbeLia.ProfileEditor.UsageProxy.ProfileEditor.Application.Startup()

            ' When the editor comes up already in its "Activation" mode, the command line is
            ' ignored and that mode's user interface is taken directly.
            If Me._profileEditor.ActiveMode Is Nothing OrElse Not Me.ProfileEditor.ActiveMode.Name.Equals("Activation") Then
                If e.Args.Count = 0 Then
                    Me._profileEditor.InitializeApplication()
                    Me._profileEditor.ActivateProfileEditorMode(String.Empty)
                Else
                    ' The first argument is the command, unless it is the only argument and names
                    ' an existing file; then it becomes the profile to open with -EditProfile. For
                    ' example, {"a.prof"} with the file present opens a.prof, and
                    ' {"-BuildFeatures", "a.prof", "out"} gives profilePath "a.prof". A lone path
                    ' to a missing file stays the command and falls to Case Else with exit code
                    ' -1.
                    Dim command As String = e.Args.First
                    Dim profilePath As String = String.Empty
                    If e.Args.Count = 1 Then
                        If System.IO.File.Exists(e.Args.First) Then
                            profilePath = e.Args.First
                            command = "-EditProfile"
                        End If
                    ElseIf e.Args.Count > 1 Then
                        profilePath = e.Args(1)
                    End If
                    ' Exit codes used below: 0 success, -1 unknown command, -2 missing argument or
                    ' template, -3 profile file not found, -4 target directory not found.
                    Select Case command
                        Case "-BuildHelpTopics"
                            ' Usage: -BuildHelpTopics target_directory_name section_template_file_name
                            Console.WriteLine("Building help topics for sections.")
                            ' Argument 1 is the target directory. Argument 2 is the template file
                            ' name, which is looked up inside that directory.
                            Dim directoryInfo As New System.IO.DirectoryInfo(e.Args(1))
                            If directoryInfo.Exists Then
                                Dim fileName As String = e.Args(2)
                                Dim templateFile As System.IO.FileInfo = directoryInfo.GetFiles(fileName).FirstOrDefault
                                If templateFile Is Nothing OrElse Not templateFile.Exists Then
                                    Console.WriteLine("Template file does not exist.")
                                    My.Application.Shutdown(-2)
                                    Return
                                End If
                                Dim sectionAssembly As System.Reflection.Assembly = GetType(CustomWorks.Profile).Assembly
                                Dim sectionBaseType As Type = GetType(CustomWorks.ProfileSection)
                                ' Creates one help topic for each concrete ProfileSection subclass
                                ' in the Profile type's assembly, skipping any whose file already
                                ' exists, so a rerun only adds topics for new sections. For a type
                                ' named MarginSection, the file is marginsection.xml and its title
                                ' and Heading1 text become "Margin".
                                For Each sectionType As Type In sectionAssembly.GetTypes
                                    If sectionType.IsSubclassOf(sectionBaseType) AndAlso Not sectionType.IsAbstract Then
                                        Dim helpFileName As String = String.Format("{0}.xml", sectionType.Name.ToLowerInvariant)
                                        If directoryInfo.GetFiles(helpFileName).Length = 0 Then
                                            Dim sectionFilePath As String = String.Concat(directoryInfo.FullName, "\", helpFileName)
                                            ' CopyTo without overwrite; the GetFiles check just
                                            ' above ensures the target file is not there yet.
                                            templateFile.CopyTo(sectionFilePath)
                                            Dim sectionDoc As New System.Xml.XmlDocument
                                            sectionDoc.Load(sectionFilePath)
                                            Dim titleNode As System.Xml.XmlNode = sectionDoc.SelectSingleNode("/topic/title")
                                            titleNode.InnerText = sectionType.Name.Replace("Section", "")
                                            Dim headingNode As System.Xml.XmlNode = sectionDoc.SelectSingleNode("//text[@styleclass=""Heading1""]")
                                            headingNode.InnerText = sectionType.Name.Replace("Section", "")
                                            Dim bodyNodes As System.Xml.XmlNodeList = sectionDoc.SelectNodes("/topic/body/para")
                                            ' The nodes are copied to a list first, so removing
                                            ' them does not disturb the enumeration of the
                                            ' selected nodes.
                                            For Each node As System.Xml.XmlElement In bodyNodes.Cast(Of System.Xml.XmlElement).ToList()
                                                node.ParentNode.RemoveChild(node)
                                            Next
                                            sectionDoc.Save(sectionFilePath)
                                        End If
                                    End If
                                Next
                                My.Application.Shutdown(0)
                            Else
                                Console.WriteLine("Target directory does not exist.")
                                My.Application.Shutdown(-4)
                            End If
                        Case "-EditProfile"
                            ' An empty path is allowed and opens the editor without a profile. A
                            ' named but missing file exits with -3.
                            If Not String.IsNullOrEmpty(profilePath) Then
                                If Not System.IO.File.Exists(profilePath) Then
                                    My.Application.Shutdown(-3)
                                    Return
                                End If
                            End If

                            Dim currentInstances As IEnumerable(Of Object) = Nothing
                            Try
                                ' Other running editors are reached late-bound through
                                ' ActiveProfilePath and Activate. If one already has this profile
                                ' open and the user answers Yes, it is brought forward and this
                                ' process exits with 0. Answering No keeps scanning, and a new
                                ' editor opens afterwards.
                                currentInstances = ProfileEditorApi.GetInstances()
                                If currentInstances IsNot Nothing Then
                                    For Each currentInstance As Object In currentInstances
                                        Dim path As String = CStr(currentInstance.GetType.InvokeMember("ActiveProfilePath", Reflection.BindingFlags.GetProperty, Nothing, currentInstance, Nothing))
                                        If path = profilePath Then
                                            Dim messageBuilder As New Text.StringBuilder
                                            messageBuilder.AppendLine("Profile editor is already active for the profile you are about to edit.")
                                            messageBuilder.AppendLine("Do you want to activate the existing editor instead of launching a new one?")
                                            Dim result As MessageBoxResult = MessageBox.Show(messageBuilder.ToString, "Editor already running", MessageBoxButton.YesNo, MessageBoxImage.Information, MessageBoxResult.Yes)
                                            If result = MessageBoxResult.Yes Then
                                                currentInstance.GetType.InvokeMember("Activate", Reflection.BindingFlags.InvokeMethod, Nothing, currentInstance, Nothing)
                                                My.Application.Shutdown(0)
                                                Return
                                            End If
                                        End If
                                    Next
                                End If
                            Finally
                                ' Runs on every path, including the early Return above, and
                                ' releases each COM object the enumeration returned.
                                If currentInstances IsNot Nothing Then
                                    For Each obj As Object In currentInstances
                                        System.Runtime.InteropServices.Marshal.ReleaseComObject(obj)
                                    Next
                                End If
                            End Try

                            Me._profileEditor.InitializeApplication()
                            Me._profileEditor.ActivateProfileEditorMode(profilePath)
                        Case "-BuildFeatures"
                            ' Usage: -BuildFeatures {path_to_profile target_directory_name}
                            Me._hostType = ApplicationHostType.Console
                            Me._profileEditor.InitializeApplication()
                            If Not String.IsNullOrEmpty(profilePath) Then
                                If Not System.IO.File.Exists(profilePath) Then
                                    My.Application.Shutdown(-3)
                                    Return
                                End If
                            End If
                            If e.Args.Count > 2 Then
                                Dim targetPath As String = e.Args(2)
                                If System.IO.Directory.Exists(targetPath) Then
                                    ' The two tasks are queued in this order because the mode must
                                    ' be active before the second task casts ActiveMode to
                                    ' ProfileEditorMode. RunPendingTasks executes both, then the
                                    ' application exits without adopting a user interface.
                                    Me._profileEditor.EnqueueTask(Sub(ByVal token As System.Threading.CancellationToken)
                                                                      Me._profileEditor.ActivateProfileEditorMode(profilePath)
                                                                  End Sub, "ActivateProfileEditorMode", Nothing, Nothing, False)
                                    Me._profileEditor.EnqueueTask(Sub(ByVal token As System.Threading.CancellationToken)
                                                                      CType(Me.ProfileEditor.ActiveMode, ProfileEditorMode).BuildFeatures(targetPath)
                                                                  End Sub, "BuildFeatures", Nothing, Nothing, False)
                                    Me._profileEditor.RunPendingTasks()
                                    My.Application.Shutdown()
                                Else
                                    My.Application.Shutdown(-4)
                                End If
                                Return
                            Else
                                My.Application.Shutdown(-2)
                                Return
                            End If
                        Case "-EditFeatures"
                            If Not String.IsNullOrEmpty(profilePath) Then
                                If Not System.IO.File.Exists(profilePath) Then
                                    My.Application.Shutdown(-3)
                                    Return
                                End If
                            End If
                            ' Needs both a profile argument and a target directory argument.
                            ' Unlike -BuildFeatures, this branch does not check that the directory
                            ' exists.
                            If e.Args.Count > 2 Then
                                Dim targetPath As String = e.Args(2)

                                Me._profileEditor.InitializeApplication()
                                Me._profileEditor.ActivateProfileEditorMode(profilePath)
                                With Me._profileEditor.MainUserInterface
                                    ' The header is wrapped in ** markers to show that saving also
                                    ' builds features.
                                    .Header = String.Format("** Building features in {0} **", .Header)
                                End With
                                Dim editor As ProfileEditorMode = CType(Me.ProfileEditor.ActiveMode, ProfileEditorMode)
                                ' Each save of the profile starts a feature build on a thread-pool
                                ' thread, and a failing build is shown in a message box rather
                                ' than ending the process. The application keeps running and
                                ' adopts the editor's user interface below.
                                AddHandler editor.ProfileSaved, Sub()
                                                                    System.Threading.ThreadPool.QueueUserWorkItem(Sub()
                                                                                                               Try
                                                                                                                   editor.BuildFeatures(targetPath)
                                                                                                               Catch ex As Exception
                                                                                                                   MessageBox.Show(ex.Message, "Failed to build features", MessageBoxButton.OK, MessageBoxImage.Error)
                                                                                                               End Try
                                                                                                           End Sub)
                                                                End Sub
                            Else
                                My.Application.Shutdown(-2)
                                Return
                            End If
                        Case "-Help", "-?"
                            Dim builder As New Text.StringBuilder
                            builder.AppendLine("Usage:")
                            builder.AppendLine("{0} [command] {arguments}")
                            builder.AppendLine("Valid commands:")
                            builder.AppendLine("-EditProfile {path_to_profile}")
                            builder.AppendLine("Opens profile for editing.")
                            builder.AppendLine("-BuildFeatures {path_to_profile target_directory_name}")
                            builder.AppendLine("Builds profile features to external files into target directory.")
                            builder.AppendLine("-EditFeatures {path_to_profile target_directory_name}")
                            builder.AppendLine("Builds profile features to external files into target directory interactively.")
                            builder.AppendLine("-Help|-?")
                            builder.AppendLine("Shows this help message.")
                            ' The usage text is shown as a message box, and the application then
                            ' exits with the default code.
                            MessageBox.Show(builder.ToString, "Profile Editor Command Line Usage", MessageBoxButton.OK, MessageBoxImage.Information)
                            My.Application.Shutdown()
                            Return
                        Case Else
                            ' An unknown command, or a profile path followed by another
                            ' argument, opens nothing.
                            My.Application.Shutdown(-1)
                            Return
                    End Select

                End If
            End If

            ' Reached with no argument, or after an interactive command.
            Me._mainUserInterface = Me._profileEditor.MainUserInterface

        Catch ex As Exception
            ' Records the exception through the usage recorder before reporting it, then shuts
            ' down with exit code -1.
            SolbeLia.ProfileEditor.UsageProxy.ProfileEditor.UsageRecorder.RecordException(ex)
            Dim errorBuilder As New Text.StringBuilder
            errorBuilder.AppendLine("Unhandled exception occured while trying to start CustomWorks Profile Editor:")
            errorBuilder.AppendLine("Unhandled exception occured while trying to start Profile Editor:")
            errorBuilder.AppendLine(ex.ToString)
            errorBuilder.AppendLine("Stack trace:")
            errorBuilder.AppendLine(ex.StackTrace)
            errorBuilder.AppendLine("The application will now exit.")
            MsgBox(errorBuilder.ToString, MsgBoxStyle.Critical, "Error")
            Me.Shutdown(-1)
        End Try
    End Sub

    ''' <summary>
    ''' Undoes startup in this order: usage state, then the Closing event, then the editor's
    ''' application and services before the host's services, then usage recording, and finally the
    ''' trace.
    ''' </summary>
    Private Sub Application_Exit(ByVal sender As Object, ByVal e As System.Windows.ExitEventArgs) Handles Me.Exit

        'disposable state
        If Me._state IsNot Nothing Then
            Me._state.Dispose()
            Me._state = Nothing
        End If

        Me.OnClosing(EventArgs.Empty)
        ' Editor and host services exist only once the editor has been constructed, so they are
        ' torn down only in that case.
        If Me._profileEditor IsNot Nothing Then
            Me._profileEditor.TerminateApplication()
            Me._profileEditor.TerminateServices()
            Me.TerminateServices()
        End If

        SolbeLia.ProfileEditor.UsageProxy.ProfileEditor.Application.Shutdown()
        SolbeLia.ProfileEditor.Application.TerminateUsageProxy()

        ' Disposed last, so the trace stays open while every other shutdown step runs.
        If Me._diagnosticsService IsNot Nothing Then
            Me._diagnosticsService.Dispose()
            Me._diagnosticsService = Nothing
        End If
    End Sub

#Region "IApplicationHost"

    ''' <summary>
    ''' Builds the host-side objects that GetService hands out. The view and mode factories are set
    ''' up for the "StandaloneApplication" configuration, and images resolve as .png resources.
    ''' </summary>
    Private Sub InitializeServices() Implements Interfaces.Application.IApplicationHost.InitializeServices
        Me._userInterfaceFactory = New UserInterfaceFactory
        Me._viewFactory = New ViewFactory(Me.GetType.Assembly)
        Me._viewFactory.Initialize("StandaloneApplication")

        Me._modeFactory = New CallingAssemblyModeFactory(Me._profileEditor)
        Me._modeFactory.Initialize("StandaloneApplication")

        Me._imageResource = New Library.Application.ImageResource(Me, ".png")

        Me._services = New Services(Me._profileEditor)

    End Sub

    ''' <summary>
    ''' The UI factory and the service container are disposed; the view and mode factories are only
    ''' dropped.
    ''' </summary>
    Private Sub TerminateServices() Implements Interfaces.Application.IApplicationHost.TerminateServices
        Me._userInterfaceFactory.Dispose()
        Me._userInterfaceFactory = Nothing

        Me._viewFactory = Nothing

        Me._modeFactory = Nothing

        Me._services.Dispose()
        Me._services = Nothing

    End Sub

    ''' <summary>
    ''' Returns the first object, in the order host, mode factory, view factory, UI factory, image
    ''' resource, whose runtime type is assignable to T; otherwise it asks the service container.
    ''' GetService(Of IApplicationHost) therefore returns this object. Relies on InitializeServices
    ''' having filled these fields.
    ''' </summary>
    Public Function GetService(Of T As Class)() As T Implements Interfaces.Application.IApplicationHost.GetService
        Dim objects() As Object = New Object() {Me, Me._modeFactory, Me._viewFactory, Me._userInterfaceFactory, Me._imageResource}
        For Each o As Object In objects
            If GetType(T).IsAssignableFrom(o.GetType) Then
                Return CType(o, T)
            End If
        Next

        Return Me._services.GetService(Of T)()

    End Function

    Public ReadOnly Property HostType As Interfaces.Application.ApplicationHostType Implements Interfaces.Application.IApplicationHost.HostType
        Get
            Return Me._hostType
        End Get
    End Property

    ''' <summary>
    ''' Both Close and a terminated main user interface call Shutdown, which raises Exit and so runs
    ''' Application_Exit.
    ''' </summary>
    Private Sub Close() Implements Interfaces.Application.IApplicationHost.Close
        Me.Shutdown()
    End Sub

    Private Sub _mainUserInterface_Terminated(ByVal sender As Object, ByVal e As System.EventArgs) Handles _mainUserInterface.Terminated
        Me.Shutdown()
    End Sub

    Public Event Closing As EventHandler Implements Interfaces.Application.IApplicationHost.Closing

    Protected Sub OnClosing(ByVal e As EventArgs)
        RaiseEvent Closing(Me, e)
    End Sub

#End Region

    ''' <summary>
    ''' IApplicationHost brings in IObserver(Of IFeed); feed notifications are accepted and ignored
    ''' here.
    ''' </summary>
    Public Sub OnCompleted() Implements System.IObserver(Of Interfaces.Application.IFeed).OnCompleted

    End Sub

    Public Sub OnError(ByVal [error] As System.Exception) Implements System.IObserver(Of Interfaces.Application.IFeed).OnError

    End Sub

    Public Sub OnNext(ByVal value As IFeed) Implements System.IObserver(Of Interfaces.Application.IFeed).OnNext
    End Sub

    ''' <summary>
    ''' Returns the handle of the window holding the editor's main user interface, narrowed with
    ''' ToInt32. It returns 0 when there is no editor, no interface, or the interface is not inside
    ''' a window.
    ''' </summary>
    Public ReadOnly Property HWnd As Integer Implements IApplicationHost.HWnd
        Get
            If Me._profileEditor Is Nothing Then
                Return 0
            ElseIf Me._profileEditor.MainUserInterface Is Nothing Then
                Return 0
            End If
            Dim curWin As Window = Window.GetWindow(CType(Me._profileEditor.MainUserInterface, DependencyObject))
            If curWin Is Nothing Then
                Return 0
            End If
            Dim wih As New System.Windows.Interop.WindowInteropHelper(curWin)
            Return wih.Handle.ToInt32
        End Get
    End Property

End Class
