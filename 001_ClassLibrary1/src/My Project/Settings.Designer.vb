Namespace My

    ''' <summary>
    ''' The project's application settings. A caller's config file can set them in its
    ''' applicationSettings section, under ClassLibrary1.My.MySettings.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>
        ''' The URL of the entreservice web service; its default is the web reference's address.
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.SpecialSettingAttribute(Global.System.Configuration.SpecialSetting.WebServiceUrl),
         Global.System.Configuration.DefaultSettingValueAttribute("http://dataservice.ralvitra.se/entreservice.asmx")>
        Public ReadOnly Property ClassLibrary1_se_ralvitra_dataservice_entreservice() As String
            Get
                Return CType(Me("ClassLibrary1_se_ralvitra_dataservice_entreservice"), String)
            End Get
        End Property
    End Class
End Namespace
