Imports System.IO
Imports System.Xml.Serialization

Namespace CustomWorks

    ''' <summary>
    ''' A CustomWorks profile (.cwpx): its sections, stored as plain XML.
    ''' </summary>
    Public Class Profile

        Private Shared ReadOnly Serializer As New XmlSerializer(GetType(Profile))

        Public Property Sections As New List(Of ProfileSection)

        ''' <summary>
        ''' Throws InvalidOperationException when the file holds no profile.
        ''' </summary>
        Public Shared Function Load(ByVal path As String) As Profile
            Using stream As New FileStream(path, FileMode.Open, FileAccess.Read)
                Return CType(Serializer.Deserialize(stream), Profile)
            End Using
        End Function

        Public Sub Save(ByVal path As String)
            Using stream As New FileStream(path, FileMode.Create)
                Serializer.Serialize(stream, Me)
            End Using
        End Sub

        ''' <summary>
        ''' Writes each feature into its own file, named after the feature, in the existing
        ''' targetDirectory. An older file of the same name is overwritten.
        ''' </summary>
        Public Sub BuildFeatures(ByVal targetDirectory As String)
            For Each section As FeatureSection In Sections.OfType(Of FeatureSection)()
                For Each feature As Feature In section.Features
                    File.WriteAllText(Path.Combine(targetDirectory, feature.Name), feature.Text)
                Next
            Next
        End Sub

    End Class

End Namespace
