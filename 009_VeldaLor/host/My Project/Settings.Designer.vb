Option Strict On
Option Explicit On

Namespace My
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>Address of the web host (webhost.sh) serving /v12/mdimenu.aspx.</summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("127.0.0.1:8080")>
        Public ReadOnly Property WebHost() As String
            Get
                Return CType(Me("WebHost"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.VeldaLorHost.My.MySettings
            Get
                Return Global.VeldaLorHost.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
