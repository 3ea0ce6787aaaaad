Imports System.Windows
Imports SolbeLia.Interfaces.Application
Imports SolbeLia.Library.Application

Namespace Wpf

    ''' <summary>
    ''' Creates the main user interface, a window with the ProfileEditor image as its icon;
    ''' Dispose closes the windows that it made.
    ''' </summary>
    Public Class UserInterfaceFactory
        Implements IDisposable

        Private ReadOnly _windows As New List(Of Window)

        Public Function CreateUserInterface(ByVal images As ImageResource) As IUserInterface
            Dim window As New UserInterfaceWindow With {.Icon = images.GetImage("ProfileEditor")}
            _windows.Add(window)
            Return window
        End Function

        Public Sub Dispose() Implements IDisposable.Dispose
            For Each window As Window In _windows
                window.Close()
            Next
            _windows.Clear()
        End Sub

    End Class

    ''' <summary>
    ''' A window as the main user interface: Header is its title, and Terminated is raised when it
    ''' has closed.
    ''' </summary>
    Public Class UserInterfaceWindow
        Inherits Window
        Implements IUserInterface

        Public Sub New()
            Width = 800
            Height = 600
        End Sub

        Public Property Header As String Implements IUserInterface.Header
            Get
                Return Title
            End Get
            Set(ByVal value As String)
                Title = value
            End Set
        End Property

        Public Event Terminated As EventHandler Implements IUserInterface.Terminated

        Protected Overrides Sub OnClosed(ByVal e As EventArgs)
            MyBase.OnClosed(e)
            RaiseEvent Terminated(Me, e)
        End Sub

    End Class

End Namespace
