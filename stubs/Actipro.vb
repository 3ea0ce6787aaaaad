' Stand-in for Actipro's WPF themes, which are not served here: it keeps the theme settings that
' the program makes, and themes nothing.

Namespace ActiproSoftware.Windows.Themes

    Public NotInheritable Class ThemeManager

        Public Shared Property AreNativeThemesEnabled As Boolean
        Public Shared Property CurrentTheme As String

        ' Batching and registering change nothing here, as nothing is themed.
        Public Shared Sub BeginUpdate()
        End Sub

        Public Shared Sub EndUpdate()
        End Sub

        Public Shared Sub RegisterThemeDefinition(ByVal definition As Generation.OfficeColorfulThemeDefinition)
        End Sub

    End Class

End Namespace

Namespace ActiproSoftware.Windows.Themes.Generation

    Public Class OfficeColorfulThemeDefinition

        Public Sub New(ByVal name As String)
            Me.Name = name
        End Sub

        Public ReadOnly Property Name As String
        Public Property BaseColorOrange As System.Windows.Media.Color
        Public Property PrimaryAccentColorFamilyName As ColorFamilyName
        Public Property WindowColorFamilyName As ColorFamilyName

    End Class

    Public Enum ColorFamilyName
        Blue
    End Enum

End Namespace
