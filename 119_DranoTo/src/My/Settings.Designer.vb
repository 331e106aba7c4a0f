Option Strict On
Option Explicit On

Namespace My

    '''<summary>
    '''  The application settings of DranoTo: the address of the ZenteBex web service, which the
    '''  .config file of the program may override (the default points at this machine).
    '''</summary>
    <Global.System.Runtime.CompilerServices.CompilerGeneratedAttribute()> _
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
         Global.System.Configuration.DefaultSettingValueAttribute("http://localhost:8080/ZenteBex")> _
        Public ReadOnly Property DranoTo_NorteVo_ZenteBex() As String
            Get
                Return CType(Me("DranoTo_NorteVo_ZenteBex"), String)
            End Get
        End Property
    End Class
End Namespace
