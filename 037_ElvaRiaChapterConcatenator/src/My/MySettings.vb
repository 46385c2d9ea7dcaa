Namespace My

    ''' <summary>
    ''' The program's settings (App.config, applicationSettings section ElvaRia.ChapterConcatenator.My.MySettings).
    ''' </summary>
    Partial Friend NotInheritable Class MySettings
        Inherits Global.System.Configuration.ApplicationSettingsBase

        Private Shared defaultInstance As MySettings = CType(Global.System.Configuration.ApplicationSettingsBase.Synchronized(New MySettings()), MySettings)

        Public Shared ReadOnly Property [Default]() As MySettings
            Get
                Return defaultInstance
            End Get
        End Property

        ''' <summary>Address of the knowledge-base article the help link opens; empty keeps the built-in one.</summary>
        <Global.System.Configuration.ApplicationScopedSettingAttribute(),
         Global.System.Configuration.DefaultSettingValueAttribute("")>
        Public ReadOnly Property KbArticle() As String
            Get
                Return CType(Me("KbArticle"), String)
            End Get
        End Property
    End Class

    <Global.Microsoft.VisualBasic.HideModuleNameAttribute()>
    Friend Module MySettingsProperty
        Friend ReadOnly Property Settings() As Global.ElvaRia.ChapterConcatenator.My.MySettings
            Get
                Return Global.ElvaRia.ChapterConcatenator.My.MySettings.Default
            End Get
        End Property
    End Module
End Namespace
