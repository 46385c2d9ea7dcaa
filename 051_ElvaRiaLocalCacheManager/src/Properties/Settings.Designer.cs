namespace ElvaRia.LocalCache.Manager.Properties
{
    /// <summary>Application settings of the local-cache manager (App.config, section applicationSettings).</summary>
    internal sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase
    {
        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));

        public static Settings Default
        {
            get { return defaultInstance; }
        }

        /// <summary>How many videos download at the same time.</summary>
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("1")]
        public int MaximumDownloader
        {
            get { return ((int)(this["MaximumDownloader"])); }
        }
    }
}
