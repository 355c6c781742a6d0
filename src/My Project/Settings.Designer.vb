Option Strict On
Option Explicit On

Namespace My

    ' The program's settings. AppDrive is the drive the program's folders hang from: company
    ' folders under AppDrive\SOFYSDAT\ and the program folder AppDrive\WSOFYS-7. The program
    ' writes every path it builds in upper case (as on a drive letter), so on this machine the
    ' folder is an upper-case one at the root.
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute(),
     Global.System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "16.0.0.0"),
     Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("/MELTAVIA")>
        Public Property AppDrive() As String
            Get
                Return CType(Me("AppDrive"), String)
            End Get
            Set(value As String)
                Me("AppDrive") = value
            End Set
        End Property

        ' The SQL Server that holds the shared screen configuration CONFIGCLI.
        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("127.0.0.1")>
        Public Property ServidorVirtual() As String
            Get
                Return CType(Me("ServidorVirtual"), String)
            End Get
            Set(value As String)
                Me("ServidorVirtual") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute(),
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute(),
     Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.Meltavia.My.MySettings
            Get
                Return Global.Meltavia.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
