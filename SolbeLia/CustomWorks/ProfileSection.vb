Imports System.Xml.Serialization

Namespace CustomWorks

    ''' <summary>
    ''' A named part of a profile. Every concrete section is listed in XmlInclude, so that a
    ''' profile's XML can hold it.
    ''' </summary>
    <XmlInclude(GetType(FeatureSection))>
    Public MustInherit Class ProfileSection

        <XmlAttribute>
        Public Property Name As String

    End Class

End Namespace
