''' <summary>
''' My.Application of a WPF program, as in Visual Basic's WPF projects: the running Application,
''' with the executable's Info. The Profile Editor links this file too.
''' </summary>
Partial Class Application

    Friend ReadOnly Property Info As Microsoft.VisualBasic.ApplicationServices.AssemblyInfo
        Get
            Return New Microsoft.VisualBasic.ApplicationServices.AssemblyInfo(System.Reflection.Assembly.GetExecutingAssembly())
        End Get
    End Property

End Class

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MyWpfExtension

        Friend ReadOnly Property Application As Application
            Get
                Return CType(Global.System.Windows.Application.Current, Application)
            End Get
        End Property

    End Module

End Namespace
