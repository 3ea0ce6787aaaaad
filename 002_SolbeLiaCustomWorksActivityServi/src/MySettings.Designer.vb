Option Strict On
Option Explicit On

<Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(), _
 Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "17.0.3.0"), _
 Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)> _
Partial Friend NotInheritable Class MySettings
    Inherits Global.System.Configuration.ApplicationSettingsBase

    Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

    Public Shared ReadOnly Property [Default]() As MySettings
        Get
            Return defaultInstance
        End Get
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("400")> _
    Public Property LocalQueueDialogWidth() As Double
        Get
            Return CType(Me("LocalQueueDialogWidth"), Double)
        End Get
        Set(ByVal value As Double)
            Me("LocalQueueDialogWidth") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("600")> _
    Public Property LocalQueueDialogHeight() As Double
        Get
            Return CType(Me("LocalQueueDialogHeight"), Double)
        End Get
        Set(ByVal value As Double)
            Me("LocalQueueDialogHeight") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("320")> _
    Public Property LocalQueueDialogLeft() As Double
        Get
            Return CType(Me("LocalQueueDialogLeft"), Double)
        End Get
        Set(ByVal value As Double)
            Me("LocalQueueDialogLeft") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("200")> _
    Public Property LocalQueueDialogTop() As Double
        Get
            Return CType(Me("LocalQueueDialogTop"), Double)
        End Get
        Set(ByVal value As Double)
            Me("LocalQueueDialogTop") = value
        End Set
    End Property

    <Global.System.Configuration.UserScopedSettingAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Configuration.DefaultSettingValueAttribute("True")> _
    Public Property UpgradeRequired() As Boolean
        Get
            Return CType(Me("UpgradeRequired"), Boolean)
        End Get
        Set(ByVal value As Boolean)
            Me("UpgradeRequired") = value
        End Set
    End Property
End Class

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(), _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")> _
        Friend ReadOnly Property Settings() As Global.SolbeLia.CustomWorks.ActivityService.MySettings
            Get
                Return Global.SolbeLia.CustomWorks.ActivityService.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
