namespace ElvaRia.Library.DownloadService.Host.Properties
{
    [System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "14.0.0.0")]
    internal sealed class Settings : System.Configuration.ApplicationSettingsBase
    {
        private static Settings defaultInstance = (Settings)System.Configuration.SettingsBase.Synchronized(new Settings());

        public static Settings Default
        {
            get
            {
                return defaultInstance;
            }
        }

        [System.Configuration.ApplicationScopedSetting]
        [System.Diagnostics.DebuggerNonUserCode]
        [System.Configuration.DefaultSettingValue("15000")]
        public int StreamReadTimeout
        {
            get
            {
                return (int)this["StreamReadTimeout"];
            }
        }

        [System.Configuration.ApplicationScopedSetting]
        [System.Diagnostics.DebuggerNonUserCode]
        [System.Configuration.DefaultSettingValue("600")]
        public int TransactionCheckingInterval
        {
            get
            {
                return (int)this["TransactionCheckingInterval"];
            }
        }

        [System.Configuration.ApplicationScopedSetting]
        [System.Diagnostics.DebuggerNonUserCode]
        [System.Configuration.DefaultSettingValue("2")]
        public int MaxProcessingItems
        {
            get
            {
                return (int)this["MaxProcessingItems"];
            }
        }

        [System.Configuration.ApplicationScopedSetting]
        [System.Diagnostics.DebuggerNonUserCode]
        [System.Configuration.DefaultSettingValue("2048")]
        public int MaxWaitingItems
        {
            get
            {
                return (int)this["MaxWaitingItems"];
            }
        }

        [System.Configuration.ApplicationScopedSetting]
        [System.Diagnostics.DebuggerNonUserCode]
        [System.Configuration.DefaultSettingValue("localhost")]
        public string DownloadServerAddress
        {
            get
            {
                return (string)this["DownloadServerAddress"];
            }
        }

        [System.Configuration.ApplicationScopedSetting]
        [System.Diagnostics.DebuggerNonUserCode]
        [System.Configuration.DefaultSettingValue("9064")]
        public int DownloadServerPort
        {
            get
            {
                return (int)this["DownloadServerPort"];
            }
        }

        [System.Configuration.ApplicationScopedSetting]
        [System.Diagnostics.DebuggerNonUserCode]
        [System.Configuration.DefaultSettingValue("AUS:https://online.au-region.example;GBR:https://online.gb-region.example;NZL:https://online.nz-region.example;ZAF:https://online.za-region.example")]
        public string VideoOnlineLinks
        {
            get
            {
                return (string)this["VideoOnlineLinks"];
            }
        }

        [System.Configuration.ApplicationScopedSetting]
        [System.Diagnostics.DebuggerNonUserCode]
        [System.Configuration.DefaultSettingValue("00000000-0000-0000-0000-000000000000")]
        public string CustomerGuid
        {
            get
            {
                return (string)this["CustomerGuid"];
            }
        }

        [System.Configuration.ApplicationScopedSetting]
        [System.Diagnostics.DebuggerNonUserCode]
        [System.Configuration.DefaultSettingValue("AUS")]
        public string CountryCode
        {
            get
            {
                return (string)this["CountryCode"];
            }
        }
    }
}
