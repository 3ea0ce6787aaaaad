Imports System.Xml.Serialization

Namespace CustomWorks

    ''' <summary>
    ''' A section that holds features, which Profile.BuildFeatures writes to files.
    ''' </summary>
    Public Class FeatureSection
        Inherits ProfileSection

        Public Property Features As New List(Of Feature)

    End Class

    ''' <summary>
    ''' A named text: building it writes the text into a file of that name.
    ''' </summary>
    Public Class Feature

        <XmlAttribute>
        Public Property Name As String

        Public Property Text As String

    End Class

End Namespace
