Imports SolbeLia.Interfaces.Application

Namespace ProfileEditor

    ''' <summary>
    ''' The editor's services that its host hands on: this editor's registration for
    ''' ProfileEditorApi, which Dispose revokes.
    ''' </summary>
    Public Class Services
        Implements IServiceContainer, IDisposable

        Private ReadOnly _api As ProfileEditorApi

        Public Sub New(ByVal editor As Application)
            _api = New ProfileEditorApi(editor)
        End Sub

        Public Function GetService(Of T As Class)() As T Implements IServiceContainer.GetService
            Return TryCast(_api, T)
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            _api.Dispose()
        End Sub

    End Class

End Namespace
