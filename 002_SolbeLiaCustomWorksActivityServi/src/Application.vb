' Runs a system-tray application that hosts a WorkflowActivityService on a background thread and
' shows the service's events as balloon tips. On startup it initialises the usage proxy, upgrades
' settings, and shuts down if another process from the same executable file is already running.
' Otherwise it builds the tray menu and starts RunService. From the menu the user can open the
' service's local queue, toggle a registry flag that enables or disables the PDM add-in, or quit.
' Quitting cancels the shared token and waits for the thread before shutting down, and the Exit
' handler then saves settings and releases the usage session.
Imports System.Windows.Forms
Imports System.Threading

''' <summary>
''' Interaction logic for Application.xaml
''' </summary>
Class Application

    Inherits System.Windows.Application

    ''' <summary>
    ''' Created only in Application_Startup when no other instance is running, so it stays Nothing
    ''' in a copy that shuts down at once.
    ''' </summary>
    Public Shared WithEvents SystemTrayIcon As Global.System.Windows.Forms.NotifyIcon

    ''' <summary>
    ''' Added to _menu in Application_Startup; WithEvents lets the Handles clauses below receive
    ''' their Click events.
    ''' </summary>
    Private WithEvents _quitMenuItem As New MenuItem("Quit")
    Private WithEvents _showQueueMenuItem As New MenuItem("Show queue")
    Private WithEvents _aboutMenuItem As New MenuItem("About...")
    Private WithEvents _enableDisableAddin As New MenuItem("Enable/disable PDM Add-in on this workstation")

    Private _serviceThread As Thread
    ''' <summary>
    ''' RunService polls this every 100 ms, and Cancel from the Quit item ends that loop.
    ''' </summary>
    Private _cancellationToken As CancellationTokenSource
    Private WithEvents _menu As New ContextMenu

    ''' <summary>
    ''' Created in Application_Startup before the instance check and disposed in Application_Exit,
    ''' so it exists even when a duplicate copy shuts down immediately.
    ''' </summary>
    Private _session As IDisposable
    ''' <summary>
    ''' Set by the service thread while the service is alive and cleared before it is disposed, so
    ''' the queue menu item does nothing before start or after stop.
    ''' </summary>
    Private _service As WorkflowActivityService

    ''' <summary>
    ''' Reads the "Settings" entry from the application resources; Application_Exit saves it.
    ''' </summary>
    Friend ReadOnly Property Settings As MySettings
        Get
            Return CType(Resources("Settings"), MySettings)
        End Get
    End Property

    ''' <summary>
    ''' Saves settings and disposes the session before TerminateUsageProxy, the reverse of the order
    ''' in which Startup set them up.
    ''' </summary>
    Private Sub Application_Exit(sender As Object, e As System.Windows.ExitEventArgs) Handles Me.Exit
        Settings.Save()
        _session.Dispose()
        CustomWorks.Application.TerminateUsageProxy()
    End Sub

    Private Sub Application_Startup(sender As Object, e As System.Windows.StartupEventArgs) Handles Me.Startup
        ' The usage name is the last segment of the assembly name. For example,
        ' "SolbeLia.CustomWorks.ActivityService" gives "ActivityService".
        CustomWorks.Application.InitializeUsageProxy _
            (Me.GetType().Assembly.GetName().Name.Split(".").Last(), My.Application.Info.Version, Nothing, Nothing)
        _session = New UsageProxy.CustomWorks6.ActivityService(My.Application.Info.Version.ToString())

        ' Carries settings over from an earlier build once; clearing the flag and saving keeps the
        ' upgrade from running again on the next start.
        If My.Settings.UpgradeRequired Then
            My.Settings.Upgrade()
            My.Settings.UpgradeRequired = False
            My.Settings.Save()
        End If

        ' A second copy of the same executable exits without a tray icon or service thread.
        If PreviousInstance() IsNot Nothing Then
            Current.Shutdown()
        Else
            SystemTrayIcon = New System.Windows.Forms.NotifyIcon()
            SystemTrayIcon.Icon = New System.Drawing.Icon(GetType(Application), "CW_ikoni_48x48.ico")
            SystemTrayIcon.Visible = True
            UpdateEnableDisableAddinText()
            _menu.MenuItems.Add(_aboutMenuItem)
            _menu.MenuItems.Add(_showQueueMenuItem)
            _menu.MenuItems.Add(_enableDisableAddin)
            _menu.MenuItems.Add(_quitMenuItem)
            SystemTrayIcon.ContextMenu = _menu
            ' The token must exist before the thread starts because RunService reads it; as a
            ' background thread it does not keep the process alive on its own.
            _cancellationToken = New CancellationTokenSource
            _serviceThread = New Thread(AddressOf RunService)
            _serviceThread.IsBackground = True
            _serviceThread.Start()
        End If


    End Sub

    ''' <summary>
    ''' Cancel ends RunService's loop, and Join waits until the service has terminated and been
    ''' disposed. The icon is then disposed so it leaves the tray, and Shutdown raises Exit.
    ''' </summary>
    Private Sub _quitMenuItem_Click(sender As Object, e As EventArgs) Handles _quitMenuItem.Click
        _cancellationToken.Cancel()
        _serviceThread.Join()
        SystemTrayIcon.Dispose()
        Current.Shutdown()
    End Sub

    ''' <summary>
    ''' Returns another process with the same process name and the same executable path, or Nothing.
    ''' A same-named process started from a different folder does not match.
    ''' </summary>
    Private Shared Function PreviousInstance() As Process
        Dim currentProcess As Process = System.Diagnostics.Process.GetCurrentProcess()

        For Each otherProcess As Process In Process.GetProcessesByName(currentProcess.ProcessName)
            Try
                If otherProcess.Id <> currentProcess.Id And _
                  otherProcess.MainModule.FileName = currentProcess.MainModule.FileName Then
                    Return otherProcess
                End If
            Catch ex As System.ComponentModel.Win32Exception
                ' The modules of another user's process can't be read: it is not this user's copy.
            End Try
        Next
        Return Nothing
    End Function

    Private Sub _aboutMenuItem_Click(sender As Object, e As EventArgs) Handles _aboutMenuItem.Click
        Dim dialog As AboutDialog = New AboutDialog()
        dialog.ShowDialog()
    End Sub

    Private WithEvents _localQueueDialog As LocalQueueDialog

    ''' <summary>
    ''' Keeps at most one queue dialog open. A second click brings the open dialog forward, and the
    ''' Closed handler clears the field so the next click creates a new one.
    ''' </summary>
    Private Sub _showQueueMenuItem_Click(sender As Object, e As EventArgs) Handles _showQueueMenuItem.Click
        If _service IsNot Nothing Then
            If _localQueueDialog Is Nothing Then
                _localQueueDialog = New LocalQueueDialog(_service)
                _localQueueDialog.Show()
            Else
                _localQueueDialog.Activate()
            End If
        End If
    End Sub

    Private Sub _localQueueDialog_Closed(sender As Object, e As EventArgs) Handles _localQueueDialog.Closed
        _localQueueDialog = Nothing
    End Sub

    ''' <summary>
    ''' Runs on the background thread; the Using block disposes the service once the cancellation
    ''' loop ends and Terminate returns.
    ''' </summary>
    Private Sub RunService()
        Using service As New WorkflowActivityService
            _service = service

            service.Start()

            AddHandler service.ProcessingActivityStarted, Sub(sender, e)
                                                              SystemTrayIcon.ShowBalloonTip(5000, "CustomWorks", _
                                                                                            "Started processing activity " _
                                                                                            & e.Id.ToString(), ToolTipIcon.Info)
                                                          End Sub

            AddHandler service.ProcessingActivityCompleted, Sub(sender, e)
                                                                SystemTrayIcon.ShowBalloonTip(5000, "CustomWorks", _
                                                                                              "Processing activity " _
                                                                                                  & e.Id.ToString() _
                                                                                                  & " completed.", _
                                                                                              ToolTipIcon.Info)
                                                            End Sub

            AddHandler service.ProcessingActivityFailed, Sub(sender, e)
                                                             SystemTrayIcon.ShowBalloonTip(5000, "CustomWorks", _
                                                                                              "Processing activity " _
                                                                                                 & e.Id.ToString() _
                                                                                                 & " failed.", _
                                                                                           ToolTipIcon.Error)
                                                         End Sub

            AddHandler service.ProfileLoaded, Sub(sender, e)
                                                  SystemTrayIcon.ShowBalloonTip(5000, "CustomWorks", _
                                                                                "Profile " + e.Path + " was loaded.", ToolTipIcon.Info)
                                              End Sub

            Trace.TraceInformation("Service is running.", Me.GetType().Name)
            ' Because it polls every 100 ms, Quit can wait up to about 100 ms plus the time
            ' Terminate takes before Join returns.
            While _cancellationToken.IsCancellationRequested = False
                Thread.Sleep(100)
            End While
            Trace.TraceInformation("Terminating service...", Me.GetType().Name)
            service.Terminate()
            Trace.TraceInformation("Service stopped.", Me.GetType().Name)
            _service = Nothing

        End Using

    End Sub

    ''' <summary>
    ''' Flips the current state read from the registry, then refreshes the menu text to match.
    ''' </summary>
    Private Sub _enableDisableAddin_Click(sender As Object, e As EventArgs) Handles _enableDisableAddin.Click
        EnableDisableAddinAndWarnings(Not IsAddinDisabled)
        UpdateEnableDisableAddinText()
    End Sub

    Private Sub UpdateEnableDisableAddinText()
        ' Without a readable registry key the item is greyed out.
        If ServiceSubkey Is Nothing Then

            _enableDisableAddin.Enabled = False
            _enableDisableAddin.Text = "Enable PDM Add-in on this workstation"
        Else

            If IsAddinDisabled Then

                _enableDisableAddin.Text = "Enable PDM Add-in on this workstation"
            Else

                _enableDisableAddin.Text = "Disable PDM Add-in on this workstation"
            End If
        End If
    End Sub

    Private _serviceSubkey As Microsoft.Win32.RegistryKey = Nothing

    ''' <summary>
    ''' Opened on first use with write access and cached. A failure leaves it Nothing, so the next
    ''' access tries again. If the current-user key can't be opened, GetRegistryKey falls back to a
    ''' read-only key under HKEY_LOCAL_MACHINE.
    ''' </summary>
    Private ReadOnly Property ServiceSubkey As Microsoft.Win32.RegistryKey
        Get
            If _serviceSubkey Is Nothing Then
                Try
                    _serviceSubkey = _
                    RegistryHelper.GetRegistryKey _
                    (RegistryHelper.SERVICE_SUB_KEY_NAME, True)
                Catch ex As Exception
                    'Something went wrong reading the registry, and the reason is (probably) irrelevant
                End Try
            End If
            Return _serviceSubkey
        End Get
    End Property

    ''' <summary>
    ''' Writes Disabled as "True" or "False" in the invariant culture so that IsAddinDisabled's
    ''' Boolean.TryParse can read it back, and sets ShowDisabledWarning to "False" in both cases.
    ''' Nothing is written when the key is missing.
    ''' </summary>
    Private Sub EnableDisableAddinAndWarnings(ByVal disabled As Boolean)
        If Not ServiceSubkey Is Nothing Then
            RegistryHelper.WriteRegistryValue(ServiceSubkey, "Disabled", _
                                             disabled.ToString(System.Globalization.CultureInfo.InvariantCulture))
            RegistryHelper.WriteRegistryValue(ServiceSubkey, "ShowDisabledWarning", _
                                             False.ToString(System.Globalization.CultureInfo.InvariantCulture))
        End If
    End Sub

    ''' <summary>
    ''' A missing key or an empty or whitespace value counts as disabled. A value TryParse can't
    ''' read, such as "yes", gives False, meaning enabled.
    ''' </summary>
    Private ReadOnly Property IsAddinDisabled As Boolean
        Get
            If ServiceSubkey Is Nothing Then

                Return True
            Else
                Dim disabled As String = _
                    RegistryHelper.ReadRegistryValue(ServiceSubkey, "Disabled", False)

                If String.IsNullOrWhiteSpace(disabled) Then
                    Return True
                Else

                    Dim b As Boolean = False

                    Boolean.TryParse(disabled, b)
                    Return b
                End If
            End If
        End Get
    End Property

End Class
