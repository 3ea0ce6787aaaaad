Namespace Interfaces.Application

    ''' <summary>
    ''' Hands out the services that it holds by type; Nothing for a type it doesn't hold.
    ''' </summary>
    Public Interface IServiceContainer

        Function GetService(Of T As Class)() As T

    End Interface

End Namespace
