Namespace Interfaces.Application

    ''' <summary>
    ''' The program that hosts an editor: it hands out its services and observes the editor's feeds.
    ''' </summary>
    Public Interface IApplicationHost
        Inherits IObserver(Of IFeed)

        Sub InitializeServices()
        Sub TerminateServices()
        Function GetService(Of T As Class)() As T
        ReadOnly Property HostType As ApplicationHostType
        ReadOnly Property HWnd As Integer
        Sub Close()
        Event Closing As EventHandler

    End Interface

    ''' <summary>
    ''' How a host runs: Console shows no user interface.
    ''' </summary>
    Public Enum ApplicationHostType
        Standalone
        Console
    End Enum

    ''' <summary>
    ''' An item of news that a host observes.
    ''' </summary>
    Public Interface IFeed
    End Interface

    ''' <summary>
    ''' The main user interface: its Header, and Terminated when it closes.
    ''' </summary>
    Public Interface IUserInterface

        Property Header As String
        Event Terminated As EventHandler

    End Interface

End Namespace
