Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Edits the features of a ProfileEditorMode: their names in the grid, the selected one's text
''' below it. Save asks for a path when the profile is new.
''' </summary>
Public Class ProfileEditorView

    Private ReadOnly _mode As ProfileEditorMode

    Public Sub New(ByVal mode As ProfileEditorMode)
        InitializeComponent()
        _mode = mode
        FeaturesDataGrid.ItemsSource = mode.Features
    End Sub

    Private Sub SaveButton_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        FeaturesDataGrid.CommitEdit(DataGridEditingUnit.Row, True)
        Dim path As String = _mode.Path
        If String.IsNullOrEmpty(path) Then
            Dim dialog As New Microsoft.Win32.SaveFileDialog With {.Filter = "CustomWorks Profiles (*.cwpx)|*.cwpx"}
            If Not dialog.ShowDialog(CType(_mode.Editor.MainUserInterface, Window)).GetValueOrDefault() Then
                Return
            End If
            path = dialog.FileName
        End If
        _mode.Save(path)
    End Sub

End Class
