Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports SolbeLia.Interfaces.Application

Namespace Library.Application

    ''' <summary>
    ''' The images that the host's assembly embeds, by name plus the extension.
    ''' </summary>
    Public Class ImageResource

        Private ReadOnly _assembly As Reflection.Assembly
        Private ReadOnly _extension As String

        Public Sub New(ByVal host As IApplicationHost, ByVal extension As String)
            ' The host's runtime type picks the assembly, so images come from the program that
            ' implements the host, not from this library.
            _assembly = host.GetType().Assembly
            _extension = extension
        End Sub

        Public Function GetImage(ByVal name As String) As ImageSource
            ' For name "Open" and extension ".png" this matches a resource ending in ".Open.png".
            ' First takes the earliest of several matches and throws InvalidOperationException
            ' when none match.
            Dim resourceName As String = _assembly.GetManifestResourceNames().First(Function(n) n.EndsWith("." & name & _extension))
            Using stream As IO.Stream = _assembly.GetManifestResourceStream(resourceName)
                ' OnLoad decodes the whole image before the stream is disposed.
                Return BitmapFrame.Create(stream, BitmapCreateOptions.None, BitmapCacheOption.OnLoad)
            End Using
        End Function

    End Class

End Namespace
