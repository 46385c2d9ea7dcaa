namespace ElvaRia.Upload.Components.Properties
{
    [System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "14.0.0.0")]
    internal sealed partial class Settings : System.Configuration.ApplicationSettingsBase
    {
        private static Settings defaultInstance = (Settings)System.Configuration.SettingsBase.Synchronized(new Settings());

        public static Settings Default => defaultInstance;

        [System.Configuration.ApplicationScopedSetting]
        [System.Diagnostics.DebuggerNonUserCode]
        [System.Configuration.SpecialSetting(System.Configuration.SpecialSetting.WebServiceUrl)]
        [System.Configuration.DefaultSettingValue("http://127.0.0.1:28029/wsAdmin.asmx")]
        public string ElvaRia_Upload_Components_au_com_elvaria_home_wsAdmin => (string)this["ElvaRia_Upload_Components_au_com_elvaria_home_wsAdmin"];

        [System.Configuration.ApplicationScopedSetting]
        [System.Diagnostics.DebuggerNonUserCode]
        [System.Configuration.DefaultSettingValue("/usr/bin/ffprobe")]
        public string FFProbeFilePath => (string)this["FFProbeFilePath"];

        [System.Configuration.ApplicationScopedSetting]
        [System.Diagnostics.DebuggerNonUserCode]
        [System.Configuration.DefaultSettingValue("normal")]
        public string ConversionProcessPriority => (string)this["ConversionProcessPriority"];

        [System.Configuration.ApplicationScopedSetting]
        [System.Diagnostics.DebuggerNonUserCode]
        [System.Configuration.DefaultSettingValue("3")]
        public int MaxNumberOfRequestTry => (int)this["MaxNumberOfRequestTry"];

        [System.Configuration.ApplicationScopedSetting]
        [System.Diagnostics.DebuggerNonUserCode]
        [System.Configuration.DefaultSettingValue("False")]
        public bool EnableSecureAzureCommunication => (bool)this["EnableSecureAzureCommunication"];

        [System.Configuration.ApplicationScopedSetting]
        [System.Diagnostics.DebuggerNonUserCode]
        [System.Configuration.DefaultSettingValue("True")]
        public bool OnlySendAsciiCharacters => (bool)this["OnlySendAsciiCharacters"];

        [System.Configuration.ApplicationScopedSetting]
        [System.Diagnostics.DebuggerNonUserCode]
        [System.Configuration.DefaultSettingValue("True")]
        public bool SubtitleSyncEnabled => (bool)this["SubtitleSyncEnabled"];

        [System.Configuration.ApplicationScopedSetting]
        [System.Diagnostics.DebuggerNonUserCode]
        [System.Configuration.DefaultSettingValue("False")]
        public bool HighQualityConversionEnabled => (bool)this["HighQualityConversionEnabled"];
    }
}
