Imports System.Reflection
Imports System.Runtime.CompilerServices
Imports SolbeLia.Library

Namespace ProfileEditor

    ''' <summary>
    ''' Creates an editor's modes: for a name, the type named name plus "Mode".
    ''' </summary>
    Public Class ModeFactory
        Inherits TypeFactory

        Private ReadOnly _editor As Application

        Public Sub New(ByVal editor As Application, ByVal assembly As Assembly)
            MyBase.New(assembly)
            _editor = editor
        End Sub

        Public Function CreateMode(ByVal name As String, ByVal path As String) As Mode
            Return CType(CreateInstance(name & "Mode", _editor, path), Mode)
        End Function

    End Class

    ''' <summary>
    ''' The mode factory over the assembly that creates it.
    ''' </summary>
    Public Class CallingAssemblyModeFactory
        Inherits ModeFactory

        <MethodImpl(MethodImplOptions.NoInlining)>
        Public Sub New(ByVal editor As Application)
            MyBase.New(editor, Assembly.GetCallingAssembly())
        End Sub

    End Class

End Namespace
