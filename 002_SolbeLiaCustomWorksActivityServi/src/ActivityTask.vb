''' <summary>
''' One activity that an add-in sent: a profile whose features are built into the folder of a
''' document.
''' </summary>
Public Class ActivityTask

    Friend Sub New(ByVal id As Integer, ByVal profilePath As String, ByVal documentPath As String)
        Me.Id = id
        Me.ProfilePath = profilePath
        Me.DocumentPath = documentPath
    End Sub

    Public ReadOnly Property Id As Integer
    Public ReadOnly Property ProfilePath As String
    Public ReadOnly Property DocumentPath As String
    Public Property State As ActivityState

End Class

Public Enum ActivityState
    Queued
    Processing
    Completed
    Failed
End Enum

''' <summary>
''' The activity that an event of WorkflowActivityService is about: its Id, and the Path of its
''' profile.
''' </summary>
Public Class ActivityEventArgs
    Inherits EventArgs

    Friend Sub New(ByVal task As ActivityTask)
        Id = task.Id
        Path = task.ProfilePath
    End Sub

    Public ReadOnly Property Id As Integer
    Public ReadOnly Property Path As String

End Class
