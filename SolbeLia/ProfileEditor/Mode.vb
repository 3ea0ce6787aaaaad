Namespace ProfileEditor

    ''' <summary>
    ''' A mode of the editor, which ModeFactory creates for the editor and a path.
    ''' </summary>
    Public MustInherit Class Mode

        Protected Sub New(ByVal editor As Application)
            Me.Editor = editor
        End Sub

        Public ReadOnly Property Editor As Application

        Public MustOverride ReadOnly Property Name As String

        ''' <summary>
        ''' The file that the mode works on; empty for a new one.
        ''' </summary>
        Public Property Path As String

    End Class

End Namespace
