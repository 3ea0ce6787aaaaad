Imports System.IO
Imports Microsoft.Win32
Imports SolbeLia.Library

Public Class DiagnosticsServiceTests
    Implements IDisposable

    Private Const KeyName As String = "SOFTWARE\CadWorks Software\CustomWorks 6\General"
    ''' <summary>
    ''' The same key name is handed to DiagnosticsService, which finds the log's folder in its
    ''' TraceDirectory value.
    ''' </summary>
    Private ReadOnly _key As RegistryKey = Registry.CurrentUser.CreateSubKey(KeyName)

    <Fact>
    Public Sub TraceGoesIntoTheLogInTheRegisteredDirectoryUntilDisposed()
        Dim directory As String = AddinBaseTests.NewDirectory()
        _key.SetValue("TraceDirectory", directory)

        Using service As New DiagnosticsService(KeyName, "test.log")
            service.BeginTrace()
            Trace.TraceInformation("traced")
        End Using
        ' This trace runs after the service is disposed. Its absence from the log shows that
        ' disposing stops writing to the file.
        Trace.TraceInformation("after")

        Dim log As String = File.ReadAllText(Path.Combine(directory, "test.log"))
        Assert.Contains("traced", log)
        Assert.DoesNotContain("after", log)
    End Sub

    <Fact>
    Public Sub BeginTraceThrowsTraceHelperExceptionWhenTheLogCannotBeOpened()
        ' The subfolder is never created, so the log file cannot be opened there.
        _key.SetValue("TraceDirectory", Path.Combine(AddinBaseTests.NewDirectory(), "missing"))

        Using service As New DiagnosticsService(KeyName, "test.log")
            Assert.Throws(Of TraceHelperException)(Sub() service.BeginTrace())
        End Using
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Only the value is removed. The key stays for other runs.
        _key.DeleteValue("TraceDirectory", False)
        _key.Close()
    End Sub

End Class
