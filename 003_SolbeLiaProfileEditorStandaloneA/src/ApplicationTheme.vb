' Registers a custom Office colorful theme with blue accent and window color families and an
' adjusted orange base color, and makes it current within one theme-manager update. It then makes
' tooltips stay open effectively indefinitely.
Imports ActiproSoftware.Windows.Themes
Imports ActiproSoftware.Windows.Themes.Generation
Imports System.Windows.Controls

Public Class ApplicationTheme

    Friend Shared Sub DefineApplicationTheme()
        ' Changes made between BeginUpdate and EndUpdate take effect together, and Finally ensures
        ' EndUpdate runs even if registration throws.
        ThemeManager.BeginUpdate()
        Try
            Dim themeName As String = "Custom"
            Dim themeDefinition As New OfficeColorfulThemeDefinition(themeName)
            themeDefinition.BaseColorOrange = System.Windows.Media.Color.FromArgb(255, 255, 157, 42)
            themeDefinition.PrimaryAccentColorFamilyName = ColorFamilyName.Blue
            themeDefinition.WindowColorFamilyName = ColorFamilyName.Blue
            ThemeManager.RegisterThemeDefinition(themeDefinition)

            'Enable controls like window frames to be customized in Windows XP, Vista, and Windows 7 
            ThemeManager.AreNativeThemesEnabled = True

            'Set the initial theme 
            ThemeManager.CurrentTheme = themeName
        Finally
            ThemeManager.EndUpdate()
        End Try

        ' ShowDuration becomes Integer.MaxValue milliseconds, about 24.8 days. OverrideMetadata
        ' throws if repeated for the same type, so this method must run once per process.
        ToolTipService.ShowDurationProperty.OverrideMetadata(GetType(System.Windows.DependencyObject), New System.Windows.FrameworkPropertyMetadata(Integer.MaxValue))

    End Sub

End Class
