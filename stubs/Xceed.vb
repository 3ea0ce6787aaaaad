' Stand-in for Xceed's DataGrid licensing, which is not served here. It holds the key that the
' program sets; no key is made here, and nothing checks or passes it.

Namespace Xceed.Wpf.DataGrid

    Public NotInheritable Class Licenser

        Public Shared Property LicenseKey As String

    End Class

End Namespace
