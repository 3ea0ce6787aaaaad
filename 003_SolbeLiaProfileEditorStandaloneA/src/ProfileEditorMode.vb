Imports SolbeLia.CustomWorks

''' <summary>
''' The ProfileEditor mode: edits one profile, a new one for an empty path, whose view edits the
''' features of its first feature section; a new profile gets one.
''' </summary>
Public Class ProfileEditorMode
    Inherits SolbeLia.ProfileEditor.Mode

    Public Event ProfileSaved As EventHandler

    Public Sub New(ByVal editor As SolbeLia.ProfileEditor.Application, ByVal path As String)
        MyBase.New(editor)
        Me.Path = path
        Profile = If(String.IsNullOrEmpty(path), New Profile, Profile.Load(path))
        If Not Profile.Sections.OfType(Of FeatureSection)().Any() Then
            Profile.Sections.Add(New FeatureSection With {.Name = "Features"})
        End If
    End Sub

    Public Overrides ReadOnly Property Name As String
        Get
            Return "ProfileEditor"
        End Get
    End Property

    Public ReadOnly Property Profile As Profile

    Public ReadOnly Property Features As List(Of Feature)
        Get
            Return Profile.Sections.OfType(Of FeatureSection)().First().Features
        End Get
    End Property

    Public Sub Save(ByVal path As String)
        Profile.Save(path)
        Me.Path = path
        RaiseEvent ProfileSaved(Me, EventArgs.Empty)
    End Sub

    Public Sub BuildFeatures(ByVal targetDirectory As String)
        Profile.BuildFeatures(targetDirectory)
    End Sub

End Class
