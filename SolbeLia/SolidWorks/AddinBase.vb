Imports System.CodeDom.Compiler
Imports System.IO
Imports System.Net.Sockets

Namespace SolidWorks.EpdmAddin

    ''' <summary>
    ''' Base class of the PDM add-ins that the Add-in Generator compiles. Each generated add-in
    ''' knows its profile's file name, which lies beside its dll, and the activity service's port.
    ''' </summary>
    Public MustInherit Class AddinBase

        Private ReadOnly _profileFileName As String
        Private ReadOnly _servicePort As Integer

        Protected Sub New(ByVal profileFileName As String, ByVal servicePort As Integer)
            _profileFileName = profileFileName
            _servicePort = servicePort
        End Sub

        ''' <summary>
        ''' The entry that PDM's side calls with a document's path. Unless the add-in is disabled
        ''' on this workstation, it sends the activity (this add-in's profile, beside its dll, and
        ''' the document) to the activity service at 127.0.0.1 and returns the activity's id;
        ''' disabled, it sends nothing and returns 0.
        ''' </summary>
        Public Function SendActivity(ByVal documentPath As String) As Integer
            If IsDisabled Then
                Return 0
            End If
            Dim profilePath As String = Path.Combine(Path.GetDirectoryName(Me.GetType().Assembly.Location), _profileFileName)
            Using client As New TcpClient("127.0.0.1", _servicePort)
                Dim stream As NetworkStream = client.GetStream()
                Dim writer As New StreamWriter(stream)
                writer.WriteLine(profilePath)
                writer.WriteLine(documentPath)
                writer.Flush()
                Return Integer.Parse(New StreamReader(stream).ReadLine())
            End Using
        End Function

        ''' <summary>
        ''' The rule of the activity service's tray: a missing key or an empty "Disabled" value
        ''' count as disabled, and text that does not parse as a Boolean counts as enabled.
        ''' </summary>
        Private Shared ReadOnly Property IsDisabled As Boolean
            Get
                Try
                    Using key As Microsoft.Win32.RegistryKey = RegistryHelper.GetRegistryKey(RegistryHelper.SERVICE_SUB_KEY_NAME)
                        Dim disabled As String = RegistryHelper.ReadRegistryValue(key, "Disabled", False)
                        Dim b As Boolean = False
                        Return String.IsNullOrWhiteSpace(disabled) OrElse (Boolean.TryParse(disabled, b) AndAlso b)
                    End Using
                Catch ex As RegistryHelperException
                    Return True
                End Try
            End Get
        End Property

        ''' <summary>
        ''' Copies the profile and this library into targetDirectory, and compiles there a class
        ''' named className that inherits AddinBase into className.dll. Compiler errors come back
        ''' in the results; other failures, such as an unreadable profile, throw.
        ''' </summary>
        Public Shared Function GenerateAddIn(ByVal profilePath As String, ByVal targetDirectory As String, ByVal servicePort As Integer, ByVal guid As String, ByVal className As String) As CompilerResults
            Dim profileFileName As String = Path.GetFileName(profilePath)
            File.Copy(profilePath, Path.Combine(targetDirectory, profileFileName), True)
            Dim libraryPath As String = Path.Combine(targetDirectory, Path.GetFileName(GetType(AddinBase).Assembly.Location))
            File.Copy(GetType(AddinBase).Assembly.Location, libraryPath, True)

            ' C#, because its CodeDom provider serves on .NET Framework and Mono alike.
            Dim source As String = String.Format(
                "[System.Runtime.InteropServices.ComVisible(true)]" & vbLf &
                "[System.Runtime.InteropServices.Guid(""{0}"")]" & vbLf &
                "public class {1} : {2}" & vbLf &
                "{{" & vbLf &
                "    public {1}() : base(@""{3}"", {4}) {{ }}" & vbLf &
                "}}" & vbLf,
                guid, className, GetType(AddinBase).FullName, profileFileName.Replace("""", """"""), servicePort)

            Dim parameters As New CompilerParameters({libraryPath}, Path.Combine(targetDirectory, className & ".dll"))
            Using provider As CodeDomProvider = CodeDomProvider.CreateProvider("CSharp")
                Return provider.CompileAssemblyFromSource(parameters, source)
            End Using
        End Function

    End Class

End Namespace
