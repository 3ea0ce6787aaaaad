Imports System.Reflection

Namespace Library

    ''' <summary>
    ''' Creates instances of the types that an assembly holds in the namespace that Initialize
    ''' names by its last part.
    ''' </summary>
    Public MustInherit Class TypeFactory

        Private ReadOnly _assembly As Assembly
        Private _types As Type()

        Protected Sub New(ByVal assembly As Assembly)
            _assembly = assembly
        End Sub

        ''' <summary>
        ''' Types that can't be loaded, such as those whose libraries are missing, are passed over.
        ''' </summary>
        Public Sub Initialize(ByVal name As String)
            Dim types As Type()
            Try
                types = _assembly.GetTypes()
            Catch ex As ReflectionTypeLoadException
                types = ex.Types
            End Try
            _types = types.Where(Function(t) t IsNot Nothing AndAlso t.Namespace IsNot Nothing AndAlso t.Namespace.EndsWith(name)).ToArray()
        End Sub

        Protected Function CreateInstance(ByVal typeName As String, ByVal ParamArray args() As Object) As Object
            Return Activator.CreateInstance(_types.Single(Function(t) t.Name = typeName), args)
        End Function

    End Class

End Namespace
