Namespace My

    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property OutputDir() As String
            Get
                Return CType(Me("OutputDir"), String)
            End Get
            Set(value As String)
                Me("OutputDir") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("http://nios.kr")>
        Public Property LadderSite() As String
            Get
                Return CType(Me("LadderSite"), String)
            End Get
            Set(value As String)
                Me("LadderSite") = value
            End Set
        End Property
    End Class
End Namespace

Namespace My

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        <Global.System.ComponentModel.Design.HelpKeywordAttribute("My.Settings")>
        Friend ReadOnly Property Settings() As Global.SC2RanksParser.My.MySettings
            Get
                Return Global.SC2RanksParser.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
