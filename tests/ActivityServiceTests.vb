Imports System.IO
Imports System.Net
Imports System.Net.Sockets
Imports System.Threading
Imports Microsoft.Win32
Imports SolbeLia
Imports SolbeLia.CustomWorks.ActivityService
Imports SolbeLia.SolidWorks.EpdmAddin

' The tests share the service's registry key.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' The chain as PDM runs it: a generated add-in sends an activity, which the service processes.
''' </summary>
Public Class ActivityServiceTests
    Implements IDisposable

    ''' <summary>
    ''' Each test instance opens the service's key under the current user, creating it if needed.
    ''' Dispose deletes only the values the tests write and leaves the key itself in place.
    ''' </summary>
    Private ReadOnly _key As RegistryKey = Registry.CurrentUser.CreateSubKey(RegistryHelper.SERVICE_SUB_KEY_NAME)
    Private ReadOnly _port As Integer

    Public Sub New()
        ' A listener on port 0 lets the system pick a free loopback port. It is stopped at once so
        ' that port is free again for the service to bind.
        Dim listener As New TcpListener(IPAddress.Loopback, 0)
        listener.Start()
        _port = CType(listener.LocalEndpoint, IPEndPoint).Port
        listener.Stop()
        ' The same number is compiled into every add-in that GenerateAddin makes, so the registry
        ' and the add-ins agree on the port.
        _key.SetValue("Port", _port.ToString())
        ' "False" parses as a Boolean false, so AddinBase.IsDisabled treats the add-in as enabled.
        ' A missing or blank value would count as disabled and make SendActivity return 0.
        _key.SetValue("Disabled", "False")
    End Sub

    <Fact>
    Public Sub AddinActivityBuildsTheProfileFeaturesInTheDocumentFolder()
        Dim profilePath As String = Path.Combine(AddinBaseTests.NewDirectory(), "p.cwpx")
        ProfileTests.TwoFeatureProfile().Save(profilePath)
        Dim documentFolder As String = AddinBaseTests.NewDirectory()
        Dim events As New List(Of String)

        ' The document lies in a folder apart from the profile's, so the file checks below show
        ' where the features are built.
        Dim task As ActivityTask = RunActivity(profilePath, Path.Combine(documentFolder, "part.sldprt"), events)

        Assert.Equal(ActivityState.Completed, task.State)
        ' Only these two events are logged. The completed and failed handlers in RunActivity just
        ' end the wait and add nothing to the list.
        Assert.Equal({"Started", "ProfileLoaded"}, events)
        Assert.Equal("text of a", File.ReadAllText(Path.Combine(documentFolder, "a.txt")))
        Assert.Equal("text of b", File.ReadAllText(Path.Combine(documentFolder, "b.txt")))
    End Sub

    <Fact>
    Public Sub ActivityWhoseProfileCannotBeLoadedFails()
        Dim profilePath As String = Path.Combine(AddinBaseTests.NewDirectory(), "p.cwpx")
        ' The text is not a profile at all. RunActivity's wait also ends on
        ' ProcessingActivityFailed, so the test gets the task's state instead of timing out.
        File.WriteAllText(profilePath, "no profile")

        Dim task As ActivityTask = RunActivity(profilePath, Path.Combine(AddinBaseTests.NewDirectory(), "part.sldprt"), New List(Of String))

        Assert.Equal(ActivityState.Failed, task.State)
    End Sub

    ''' <summary>
    ''' "True" parses as true, and "" is blank. IsDisabled counts both as disabled, so SendActivity
    ''' returns 0 before it builds a path or opens a connection.
    ''' </summary>
    <Theory>
    <InlineData("True")>
    <InlineData("")>
    Public Sub DisabledAddinSendsNothing(ByVal disabled As String)
        _key.SetValue("Disabled", disabled)
        Dim profilePath As String = Path.Combine(AddinBaseTests.NewDirectory(), "p.cwpx")
        ' The empty profile is only copied by GenerateAddIn and never read here.
        File.WriteAllText(profilePath, "")

        ' No service listens, so sending would throw.
        Assert.Equal(0, GenerateAddin(profilePath).SendActivity("part.sldprt"))
    End Sub

    <Fact>
    Public Sub RegistryHelperThrowsForAMissingKeyAndAnEmptyValue()
        ' A subkey one level below the service key that no test creates.
        Assert.Throws(Of RegistryHelperException)(Function() RegistryHelper.GetRegistryKey(RegistryHelper.SERVICE_SUB_KEY_NAME & "\Missing"))
        ' The empty value is set on the shared key, and Dispose deletes it with the others.
        _key.SetValue("Empty", "")
        Assert.Throws(Of RegistryHelperException)(Function() RegistryHelper.ReadRegistryValue(_key, "Empty"))
    End Sub

    <Fact>
    Public Sub TaskPresenterStateWritesThroughToItsTaskAndNotifies()
        Dim task As New ActivityTask(1, "p.cwpx", "part.sldprt")
        Dim presenter As New TaskPresenter(Nothing, task)
        Dim changed As String = Nothing
        AddHandler presenter.PropertyChanged, Sub(sender, e) changed = e.PropertyName

        ' The change is made through the presenter only, so the task's state below can change only
        ' by writing through.
        presenter.State = ActivityState.Completed

        Assert.Equal(ActivityState.Completed, task.State)
        Assert.Equal("State", changed)
    End Sub

    Private Function RunActivity(ByVal profilePath As String, ByVal documentPath As String, ByVal events As List(Of String)) As ActivityTask
        ' The handlers are attached before Start, so an activity cannot begin and end before they
        ' are in place.
        Using service As New WorkflowActivityService
            Dim ended As New ManualResetEventSlim
            AddHandler service.ProcessingActivityStarted, Sub(sender, e) events.Add("Started")
            AddHandler service.ProfileLoaded, Sub(sender, e) events.Add("ProfileLoaded")
            AddHandler service.ProcessingActivityCompleted, Sub(sender, e) ended.Set()
            AddHandler service.ProcessingActivityFailed, Sub(sender, e) ended.Set()
            service.Start()
            Try
                Dim id As Integer = GenerateAddin(profilePath).SendActivity(documentPath)
                ' The 30-second bound makes a lost activity fail the test instead of hanging it.
                Assert.True(ended.Wait(TimeSpan.FromSeconds(30)))
                Return service.Tasks.Single(Function(t) t.Id = id)
            Finally
                ' Terminate runs even when an assertion above fails, before Using disposes the
                ' service.
                service.Terminate()
            End Try
        End Using
    End Function

    Private Function GenerateAddin(ByVal profilePath As String) As AddinBase
        Dim directory As String = AddinBaseTests.NewDirectory()
        ' Every generated assembly is loaded into this test process, so each class needs its own
        ' name. The "N" format gives 32 hex digits with no dashes, so the name stays a valid C#
        ' identifier.
        Dim className As String = "Addin" & Guid.NewGuid().ToString("N")
        Assert.Empty(AddinBase.GenerateAddIn(profilePath, directory, _port, Guid.NewGuid().ToString(), className).Errors)
        ' The generated class's parameterless constructor passes the profile's file name and _port
        ' to AddinBase.
        Return CType(Activator.CreateInstance(Reflection.Assembly.LoadFrom(Path.Combine(directory, className & ".dll")).GetType(className)), AddinBase)
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        For Each name As String In {"Port", "Disabled", "Empty"}
            ' Passing False means a value that is absent does not throw. "Empty", for example, is
            ' set by only one test.
            _key.DeleteValue(name, False)
        Next
        _key.Close()
    End Sub

End Class
