''' <summary>
''' The product's name and version; its button closes it.
''' </summary>
Public Class AboutDialog

    Public Sub New()
        InitializeComponent()
        ProductTextBlock.Text = My.Application.Info.ProductName
        VersionTextBlock.Text = "Version " & My.Application.Info.Version.ToString()
    End Sub

End Class
