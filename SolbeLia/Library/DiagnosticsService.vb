Imports System.IO

Namespace Library

    ''' <summary>
    ''' Writes the program's trace into a log: logFileName in the folder of value "TraceDirectory"
    ''' under the registry key, else in the user's local application data.
    ''' </summary>
    Public Class DiagnosticsService
        Implements IDisposable

        ''' <summary>
        ''' Registry key name passed to RegistryHelper.GetRegistryKey to look up "TraceDirectory".
        ''' </summary>
        Private ReadOnly _key As String
        Private ReadOnly _logFileName As String
        ''' <summary>
        ''' Nothing until BeginTrace succeeds, and again after Dispose.
        ''' </summary>
        Private _listener As TextWriterTraceListener

        Public Sub New(ByVal key As String, ByVal logFileName As String)
            _key = key
            _logFileName = logFileName
        End Sub

        ''' <summary>
        ''' Throws TraceHelperException when the log can't be opened.
        ''' </summary>
        Public Sub BeginTrace()
            Dim directory As String
            Try
                Using key As Microsoft.Win32.RegistryKey = RegistryHelper.GetRegistryKey(_key)
                    directory = RegistryHelper.ReadRegistryValue(key, "TraceDirectory")
                End Using
            Catch ex As RegistryHelperException
                ' A RegistryHelperException, from either opening the key or reading the value,
                ' falls back to local application data. Other exceptions pass through to the
                ' caller.
                directory = Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData)
            End Try
            Dim logPath As String = Path.Combine(directory, _logFileName)
            Try
                ' Passing True appends to the log, keeping earlier runs. AutoFlush writes each
                ' entry at once, so the log is complete up to the last trace even if the process
                ' ends abruptly.
                _listener = New TextWriterTraceListener(New StreamWriter(logPath, True) With {.AutoFlush = True})
            Catch ex As Exception
                ' Any failure to open the file, such as a missing folder or denied access, is
                ' rewrapped with the path in the message.
                Throw New TraceHelperException(String.Format("Failed to open trace log {0}: {1}", logPath, ex.Message), ex)
            End Try
            ' Trace.Listeners is process-wide, so every Trace call in the program also lands in
            ' this log.
            Trace.Listeners.Add(_listener)
        End Sub

        Public Sub Dispose() Implements IDisposable.Dispose
            ' When BeginTrace never succeeded, or Dispose already ran, there is nothing to remove.
            If _listener IsNot Nothing Then
                Trace.Listeners.Remove(_listener)
                _listener.Dispose()
                _listener = Nothing
            End If
        End Sub

    End Class

    Public Class TraceHelperException
        Inherits Exception

        Public Sub New(ByVal message As String, ByVal innerException As Exception)
            MyBase.New(message, innerException)
        End Sub

    End Class

End Namespace
