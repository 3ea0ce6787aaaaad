Namespace Interfaces.Application

    ''' <summary>
    ''' A presenter: what a view binds to.
    ''' </summary>
    Public Interface IPresenter
    End Interface

End Namespace
