Imports System.Reflection
Imports SolbeLia.Library
Imports SolbeLia.ProfileEditor

Namespace Wpf

    ''' <summary>
    ''' Creates the view of a mode: the type named after the mode plus "View", given the mode.
    ''' </summary>
    Public Class ViewFactory
        Inherits TypeFactory

        Public Sub New(ByVal assembly As Assembly)
            MyBase.New(assembly)
        End Sub

        Public Function CreateView(ByVal mode As Mode) As Object
            Return CreateInstance(mode.Name & "View", mode)
        End Function

    End Class

End Namespace
