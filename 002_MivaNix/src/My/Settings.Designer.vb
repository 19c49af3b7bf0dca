Namespace My

    ''' <summary>
    ''' The engine's settings, each with its default; a host program's configuration file may set
    ''' them under userSettings/MivaNix.My.MySettings.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("4001")>
        Public Property AdvertPort() As Integer
            Get
                Return CType(Me("AdvertPort"), Integer)
            End Get
            Set(value As Integer)
                Me("AdvertPort") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("30")>
        Public Property Log_FileKeepDays() As Integer
            Get
                Return CType(Me("Log_FileKeepDays"), Integer)
            End Get
            Set(value As Integer)
                Me("Log_FileKeepDays") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property Device_UserPassword() As String
            Get
                Return CType(Me("Device_UserPassword"), String)
            End Get
            Set(value As String)
                Me("Device_UserPassword") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public Property Logger_SyslogHostAddr() As String
            Get
                Return CType(Me("Logger_SyslogHostAddr"), String)
            End Get
            Set(value As String)
                Me("Logger_SyslogHostAddr") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("Warning")>
        Public Property Logger_SyslogLevel() As SyslogSeverity
            Get
                Return CType(Me("Logger_SyslogLevel"), SyslogSeverity)
            End Get
            Set(value As SyslogSeverity)
                Me("Logger_SyslogLevel") = value
            End Set
        End Property

        <Global.System.Configuration.UserScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public Property Devlist_ShowConfig() As Boolean
            Get
                Return CType(Me("Devlist_ShowConfig"), Boolean)
            End Get
            Set(value As Boolean)
                Me("Devlist_ShowConfig") = value
            End Set
        End Property
    End Class
End Namespace
