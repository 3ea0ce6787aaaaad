Imports System.CodeDom.Compiler
Imports System.IO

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
