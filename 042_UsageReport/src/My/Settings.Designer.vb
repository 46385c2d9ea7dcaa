Namespace My

    ''' <summary>
    ''' The program's settings, read from UsageReport.exe.config.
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
        ''' The ElvaRia Publisher Service request log that the report is built from.
        ''' </summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("RequestLog.txt")>
        Public ReadOnly Property RequestLogFilePath() As String
            Get
                Return CType(Me("RequestLogFilePath"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty

        Friend ReadOnly Property Settings() As Global.UsageReport.My.MySettings
            Get
                Return Global.UsageReport.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
