Option Strict On
Option Explicit On

Namespace My

    '''<summary>
    '''  The program's settings, read from the applicationSettings of SollaVo.exe.config.
    '''</summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), _
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl), _
         Global.System.Configuration.DefaultSettingValueAttribute("http://127.0.0.1:8733/RENBEDORService.asmx")> _
        Public ReadOnly Property RENBEDORService_Url() As String
            Get
                Return CType(Me("RENBEDORService_Url"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()> _
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.SollaVo.My.MySettings
            Get
                Return Global.SollaVo.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
