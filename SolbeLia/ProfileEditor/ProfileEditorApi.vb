Imports System.Runtime.InteropServices
Imports System.Runtime.InteropServices.ComTypes

Namespace ProfileEditor

    ''' <summary>
    ''' A running editor as other processes see it. Each editor registers one in Windows' running
    ''' object table, under an item moniker of MonikerPrefix and its process id, and Dispose
    ''' revokes it; GetInstances finds those of the other editors. Windows only.
    ''' </summary>
    <ComVisible(True), ClassInterface(ClassInterfaceType.AutoDispatch)>
    Public Class ProfileEditorApi
        Implements IDisposable

        ''' <summary>
        ''' An item moniker's display name is the delimiter followed by the item. Process 1234
        ''' therefore shows as "!SolbeLia.ProfileEditor:1234", which is the form GetInstances
        ''' matches.
        ''' </summary>
        Private Const MonikerPrefix As String = "SolbeLia.ProfileEditor:"
        ''' <summary>
        ''' With this flag, the running object table holds the registered object alive until it is
        ''' revoked.
        ''' </summary>
        Private Const ROTFLAGS_REGISTRATIONKEEPSALIVE As Integer = 1

        Private ReadOnly _editor As Application
        ''' <summary>
        ''' Cookie returned by Register; Revoke needs it to remove this entry.
        ''' </summary>
        Private ReadOnly _registration As Integer

        <DllImport("ole32.dll")>
        Private Shared Function GetRunningObjectTable(ByVal reserved As Integer, ByRef table As IRunningObjectTable) As Integer
        End Function

        <DllImport("ole32.dll", CharSet:=CharSet.Unicode)>
        Private Shared Function CreateItemMoniker(ByVal delimiter As String, ByVal item As String, ByRef moniker As IMoniker) As Integer
        End Function

        <DllImport("ole32.dll")>
        Private Shared Function CreateBindCtx(ByVal reserved As Integer, ByRef context As IBindCtx) As Integer
        End Function

        Friend Sub New(ByVal editor As Application)
            _editor = editor
            Dim moniker As IMoniker = Nothing
            ' ThrowExceptionForHR turns a failing HRESULT into an exception, so construction stops
            ' before any registration is made.
            Marshal.ThrowExceptionForHR(CreateItemMoniker("!", MonikerPrefix & Process.GetCurrentProcess().Id, moniker))
            ' The object itself is registered. Other processes reach its public members,
            ' ActiveProfilePath and Activate, through COM.
            _registration = RunningObjectTable().Register(ROTFLAGS_REGISTRATIONKEEPSALIVE, Me, moniker)
        End Sub

        Public ReadOnly Property ActiveProfilePath As String
            Get
                ' Nothing before any mode is activated; empty for a new profile that has not been
                ' saved.
                Return If(_editor.ActiveMode Is Nothing, Nothing, _editor.ActiveMode.Path)
            End Get
        End Property

        ''' <summary>
        ''' Brings this editor's window to the front, on its UI thread.
        ''' </summary>
        Public Sub Activate()
            ' A COM call can arrive on a thread other than the window's. Invoke runs the block on
            ' the window's dispatcher and waits for it.
            Dim window As System.Windows.Window = CType(_editor.MainUserInterface, System.Windows.Window)
            window.Dispatcher.Invoke(Sub()
                                         ' A minimized window is restored first and then
                                         ' activated.
                                         If window.WindowState = System.Windows.WindowState.Minimized Then
                                             window.WindowState = System.Windows.WindowState.Normal
                                         End If
                                         window.Activate()
                                     End Sub)
        End Sub

        ''' <summary>
        ''' The registered editors but this one, as COM objects that the caller releases.
        ''' </summary>
        Public Shared Function GetInstances() As IEnumerable(Of Object)
            Dim table As IRunningObjectTable = RunningObjectTable()
            Dim context As IBindCtx = Nothing
            ' The bind context is needed only for GetDisplayName below.
            Marshal.ThrowExceptionForHR(CreateBindCtx(0, context))
            Dim monikers As IEnumMoniker = Nothing
            table.EnumRunning(monikers)
            Dim instances As New List(Of Object)
            ' One-element array, because each Next call below fetches at most one moniker. Next
            ' returns 0 (S_OK) only while it fetched one, which ends the loop.
            Dim moniker(0) As IMoniker
            While monikers.Next(1, moniker, IntPtr.Zero) = 0
                Dim name As String = Nothing
                moniker(0).GetDisplayName(context, Nothing, name)
                ' Keeps only monikers with this program's prefix, and drops the one carrying this
                ' process's own id.
                If name.StartsWith("!" & MonikerPrefix) AndAlso name <> "!" & MonikerPrefix & Process.GetCurrentProcess().Id Then
                    Dim instance As Object = Nothing
                    ' For a matching moniker, GetObject yields the other process's registered
                    ' ProfileEditorApi.
                    table.GetObject(moniker(0), instance)
                    instances.Add(instance)
                End If
            End While
            ' The list is empty when no other editor is registered.
            Return instances
        End Function

        Private Shared Function RunningObjectTable() As IRunningObjectTable
            Dim table As IRunningObjectTable = Nothing
            Marshal.ThrowExceptionForHR(GetRunningObjectTable(0, table))
            Return table
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            ' The table drops its entry and its reference, after which GetInstances in other
            ' editors no longer returns this one.
            RunningObjectTable().Revoke(_registration)
        End Sub

    End Class

End Namespace
