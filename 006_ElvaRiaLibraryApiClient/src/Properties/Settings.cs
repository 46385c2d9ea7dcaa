namespace ElvaRia.Library.Api.Client.Properties
{
    /// <summary>
    /// Endpoints of the online services. The defaults are placeholders; a host sets the real
    /// addresses in its app.config (applicationSettings/ElvaRia.Library.Api.Client.Properties.Settings).
    /// </summary>
    public sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase
    {
        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));

        public static Settings Default
        {
            get { return defaultInstance; }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("https://auth.elvaria.example/")]
        public string ElvaRiaAuthorizationEndpoint
        {
            get { return ((string)(this["ElvaRiaAuthorizationEndpoint"])); }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("https://domain.elvaria.example/")]
        public string ElvaRiaDomainApiEndpoint
        {
            get { return ((string)(this["ElvaRiaDomainApiEndpoint"])); }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("https://onlineapi.elvaria.example/")]
        public string OnlineApiServiceHostUri
        {
            get { return ((string)(this["OnlineApiServiceHostUri"])); }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("https://internalapi.elvaria.example/")]
        public string OnlineCommonServiceHostUri
        {
            get { return ((string)(this["OnlineCommonServiceHostUri"])); }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("https://online.elvaria.example/")]
        public string OnlineServiceHostUri
        {
            get { return ((string)(this["OnlineServiceHostUri"])); }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("https://thumb.elvaria.example/")]
        public string ThumbApiServiceHostUri
        {
            get { return ((string)(this["ThumbApiServiceHostUri"])); }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("https://webplayer.elvaria.example/")]
        public string WebplayerApiServiceHostUri
        {
            get { return ((string)(this["WebplayerApiServiceHostUri"])); }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("https://heartbeat.elvaria.example/")]
        public string HeartbeatApiEndpoint
        {
            get { return ((string)(this["HeartbeatApiEndpoint"])); }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool UseStaging
        {
            get { return ((bool)(this["UseStaging"])); }
        }
    }
}
