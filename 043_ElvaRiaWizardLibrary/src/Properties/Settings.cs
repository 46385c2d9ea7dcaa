using System;
using System.IO;

namespace ElvaRia.Wizard.Library.Properties
{
    /// <summary>
    /// The wizard library's settings (section ElvaRia.Wizard.Library.Properties.Settings of the
    /// wizard program's config file).
    /// </summary>
    internal sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase
    {
        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));

        public static Settings Default
        {
            get { return defaultInstance; }
        }

        /// <summary>
        /// The HTTP servers that mirror the licence files (&lt;server&gt;/&lt;key&gt;.cvlic), tried in order.
        /// </summary>
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("<?xml version=\"1.0\" encoding=\"utf-16\"?>\r\n<ArrayOfString xmlns:xsi=\"http://www.w3.org/2001/XMLSchema-instance\" xmlns:xsd=\"http://www.w3.org/2001/XMLSchema\" />")]
        public global::System.Collections.Specialized.StringCollection LicenseHttpServers
        {
            get { return ((global::System.Collections.Specialized.StringCollection)(this["LicenseHttpServers"])); }
        }

        /// <summary>
        /// The folder of the content libraries' icons, relative to the program's folder.
        /// </summary>
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("ProductIcons")]
        public string ProductIconsPath
        {
            get { return ((string)(this["ProductIconsPath"])); }
        }

        /// <summary>
        /// A path relative to the program's folder made full; a full path stays as it is.
        /// </summary>
        public string GetFullPath(string path)
        {
            return Path.GetFullPath(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, path));
        }
    }
}
