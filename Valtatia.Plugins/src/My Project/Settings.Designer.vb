Namespace My
    ''' <summary>
    ''' The project's settings: the development SMTP server that clsGeneralMethods.SendDev sends through.
    ''' </summary>
    Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared ReadOnly m_Default As MySettings = CType(Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default] As MySettings
            Get
                Return m_Default
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("127.0.0.1")>
        Public ReadOnly Property DefaultSmtpHostDev As String
            Get
                Return CType(Me("DefaultSmtpHostDev"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSetting(), Global.System.Configuration.DefaultSettingValue("25")>
        Public ReadOnly Property DefaultSmtpPortDev As Integer
            Get
                Return CType(Me("DefaultSmtpPortDev"), Integer)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleName()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings As Global.Valtatia.Plugins.My.MySettings
            Get
                Return Global.Valtatia.Plugins.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
