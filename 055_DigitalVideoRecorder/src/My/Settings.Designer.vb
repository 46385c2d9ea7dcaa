Namespace My

    ''' <summary>
    ''' The program's settings, read from DigitalVideoRecorder.exe.config: what the library manager
    ''' passes to the DVR window when it opens it.
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("0")>
        Public ReadOnly Property CategoryID() As Integer
            Get
                Return CType(Me("CategoryID"), Integer)
            End Get
        End Property

        ''' <summary>The library's data folder, ending with a separator ("/" serves on Windows and under Mono).</summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("Data/")>
        Public ReadOnly Property DataPath() As String
            Get
                Return CType(Me("DataPath"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("Data\ElvaRia.mdb")>
        Public ReadOnly Property DatabasePath() As String
            Get
                Return CType(Me("DatabasePath"), String)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("True")>
        Public ReadOnly Property IsLocalManager() As Boolean
            Get
                Return CType(Me("IsLocalManager"), Boolean)
            End Get
        End Property

        <Global.System.Configuration.ApplicationScopedSettingAttribute(), Global.System.Configuration.DefaultSettingValueAttribute("127.0.0.1")>
        Public ReadOnly Property ServerIP() As String
            Get
                Return CType(Me("ServerIP"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.DigitalVideoRecorder.My.MySettings
            Get
                Return Global.DigitalVideoRecorder.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
