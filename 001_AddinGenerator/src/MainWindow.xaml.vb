' Builds an add-in from a CustomWorks profile file. The user picks a profile, a target directory,
' a service port, a guid and a class name, and the generate handler validates these before passing
' them to AddinBase.GenerateAddIn and reporting either compiler errors or success. The target
' directory and profile path are restored from application settings on load and saved on close.
' The guid button must be used before generating, since it also fills the class name.
Imports System.ComponentModel
Imports System.IO
Imports System.Text
Imports System.Windows
Imports SolbeLia.SolidWorks.EpdmAddin
Imports Microsoft.Win32

Public Class MainWindow
    Private Sub GenerateButton_Click(sender As Object, e As RoutedEventArgs)

        ' Checks run in order and stop at the first failure, so each click reports only one
        ' problem.
        If String.IsNullOrEmpty(FilenameTextBox.Text) Then
            MessageBox.Show("Please enter or browse profile filename.")
            Return
        End If

        If (Not File.Exists(FilenameTextBox.Text)) Then
            MessageBox.Show("The profile does not exist. Please browse for an existing profile.")
            Return
        End If

        If String.IsNullOrEmpty(TargetDirectoryTextBox.Text) Then
            MessageBox.Show("Please enter or browse target directory.")
            Return
        End If

        If String.IsNullOrEmpty(ServicePortTextBox.Text) Then
            MessageBox.Show("Please enter service port number.")
            Return
        End If

        Dim servicePort As Integer = 0
        ' TryParse rejects non-numeric or out-of-range text, but the value is not checked against
        ' a port range, so 0 or 99999 pass through.
        If (Not Integer.TryParse(ServicePortTextBox.Text, servicePort)) Then
            MessageBox.Show("Service port number must be an integer.")
            Return
        End If

        If (Not Directory.Exists(TargetDirectoryTextBox.Text)) Then
            MessageBox.Show("The target directory does not exist. Please browse for an existing directory.")
            Return
        End If

        Dim guid As String = GuidTextBox.Text
        ' Whitespace-only guid or class name is rejected here, while the earlier fields only
        ' reject empty text.
        If String.IsNullOrWhiteSpace(guid) Then
            MessageBox.Show("Please generate guid.")
            Return
        End If

        Dim className As String = ClassNameTextBox.Text
        If String.IsNullOrWhiteSpace(className) Then
            MessageBox.Show("Please generate class name.")
            Return
        End If

        Dim results As System.CodeDom.Compiler.CompilerResults = Nothing
        ' An exception from generation is shown by its message and ends the click, while compiler
        ' errors come back in the returned results.
        Try
            results = AddinBase.GenerateAddIn(FilenameTextBox.Text, TargetDirectoryTextBox.Text, servicePort, guid, className)
        Catch ex As Exception
            MessageBox.Show(ex.Message, "Failed to generate add-in")
            Return
        End Try

        Dim sb As New StringBuilder()
        sb.AppendLine("Results:")

        ' If there is any error, every error text is listed, and success is reported only when the
        ' count is zero.
        If results.Errors.Count > 0 Then
            sb.AppendLine("Errors:")
            For Each err As System.CodeDom.Compiler.CompilerError In results.Errors
                sb.AppendLine(err.ErrorText)
            Next
        Else
            sb.AppendLine("Add-in generated successfully.")
        End If

        MessageBox.Show(sb.ToString())

    End Sub

    Private Sub BrowseTargetDirectoryButton_Click(sender As Object, e As RoutedEventArgs)

        Using fsd As Forms.FolderBrowserDialog = New Forms.FolderBrowserDialog()

            fsd.Description = "Browse for target directory"

            ' Falls back to the desktop when no directory has been entered yet.
            If String.IsNullOrEmpty(TargetDirectoryTextBox.Text) Then
                fsd.SelectedPath = Environment.GetFolderPath(Environment.SpecialFolder.Desktop)
            Else
                fsd.SelectedPath = TargetDirectoryTextBox.Text
            End If

            If fsd.ShowDialog() = System.Windows.Forms.DialogResult.OK Then
                TargetDirectoryTextBox.Text = fsd.SelectedPath
            End If

        End Using

    End Sub

    Private Sub BrowseProfileButton_Click(sender As Object, e As RoutedEventArgs)

        Using ofd As Forms.OpenFileDialog = New Forms.OpenFileDialog()

            ofd.Filter = "CustomWorks Profiles (*.cwpx)|*.cwpx"

            ' Prefills the dialog with the current profile path so it opens at the last choice.
            If (Not String.IsNullOrEmpty(FilenameTextBox.Text)) Then
                ofd.FileName = FilenameTextBox.Text
            End If

            If (ofd.ShowDialog() = Forms.DialogResult.OK) Then
                FilenameTextBox.Text = ofd.FileName
            End If

        End Using

    End Sub

    ''' <summary>
    ''' Pairs with the load handler, so the next session reopens with the same directory and
    ''' profile.
    ''' </summary>
    Private Sub MainWindow_Closed(sender As Object, e As System.EventArgs) Handles Me.Closed
        My.Settings.TargetDirectory = TargetDirectoryTextBox.Text
        My.Settings.SelectedProfile = FilenameTextBox.Text
        My.Settings.Save()
    End Sub

    Private Sub MainWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded

        TargetDirectoryTextBox.Text = My.Settings.TargetDirectory
        FilenameTextBox.Text = My.Settings.SelectedProfile

    End Sub

    Private Sub OpenTargetDirectoryButton_Click(sender As Object, e As RoutedEventArgs)

        ' Does nothing when the directory is missing or the box is empty.
        If (Not Directory.Exists(TargetDirectoryTextBox.Text)) Then

            Return
        End If

        Process.Start("Explorer.exe", TargetDirectoryTextBox.Text)

    End Sub

    Private Sub GenerateGuid_Click(sender As Object, e As RoutedEventArgs)

        Dim guid As String = System.Guid.NewGuid().ToString()

        GuidTextBox.Text = guid

        ' Dashes become underscores so the name can be used as an identifier, so
        ' 3f2504e0-4f89-11d3-9a0c-0305e82c3301 gives
        ' CustomWorksEpdmAddin_3f2504e0_4f89_11d3_9a0c_0305e82c3301.
        ClassNameTextBox.Text = String.Format("CustomWorksEpdmAddin_{0}", guid.Replace("-"c, "_"c))

    End Sub

End Class
