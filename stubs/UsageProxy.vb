' Stand-in for the usage recording proxies of CustomWorks, whose server is not ours: instead of
' sending usage to it, they record to Trace.

Namespace SolbeLia.CustomWorks

    Public NotInheritable Class Application

        Public Shared Sub InitializeUsageProxy(ByVal name As String, ByVal version As Version, ByVal userName As String, ByVal serverAddress As String)
            Trace.TraceInformation("Usage proxy initialized for {0} {1}.", name, version)
        End Sub

        Public Shared Sub TerminateUsageProxy()
            Trace.TraceInformation("Usage proxy terminated.")
        End Sub

    End Class

    ''' <summary>
    ''' A usage session: recorded when it begins, and when it is disposed.
    ''' </summary>
    Public MustInherit Class UsageSession
        Implements IDisposable

        Protected Sub New(ByVal version As String)
            Trace.TraceInformation("Usage session {0} {1} began.", Me.GetType().Name, version)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            Trace.TraceInformation("Usage session {0} ended.", Me.GetType().Name)
        End Sub

    End Class

End Namespace

Namespace SolbeLia.CustomWorks.UsageProxy.CustomWorks6

    Public Class ActivityService
        Inherits SolbeLia.CustomWorks.UsageSession

        Public Sub New(ByVal version As String)
            MyBase.New(version)
        End Sub

    End Class

End Namespace

Namespace SolbeLia.ProfileEditor.UsageProxy.ProfileEditor

    Public Class StandaloneApplication
        Inherits SolbeLia.CustomWorks.UsageSession

        Public Sub New(ByVal version As String)
            MyBase.New(version)
        End Sub

    End Class

    Public NotInheritable Class Application

        Public Shared Sub Startup()
            Trace.TraceInformation("Profile editor started.")
        End Sub

        Public Shared Sub Shutdown()
            Trace.TraceInformation("Profile editor shut down.")
        End Sub

    End Class

    Public NotInheritable Class UsageRecorder

        Public Shared Sub RecordException(ByVal exception As Exception)
            Trace.TraceError("Exception recorded: {0}", exception)
        End Sub

    End Class

End Namespace
