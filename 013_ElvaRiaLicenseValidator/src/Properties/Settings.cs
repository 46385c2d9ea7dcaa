namespace ElvaRia.License.Validator.Properties
{
    /// <summary>
    /// The validator's settings (section ElvaRia.License.Validator.Properties.Settings of the
    /// program's config file).
    /// </summary>
    internal sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase
    {
        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));

        public static Settings Default
        {
            get { return defaultInstance; }
        }

        /// <summary>
        /// When true, library videos that no content licence covers count as licensed (a licence
        /// that never expires); when false they are reported without a licence.
        /// </summary>
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool AllowVideosWithoutLicence
        {
            get { return ((bool)(this["AllowVideosWithoutLicence"])); }
        }
    }
}
