/*
 * Exposes the application's settings through one shared, synchronized instance. Its only setting
 * is the conversion timeout, read from configuration with a built-in default.
 */
using System.Configuration;

namespace CaptureAndConvertUtility.Properties {

    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0")]
    internal sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase {
        
        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));

        public static Settings Default {
            get {
                return defaultInstance;
            }
        }

        /// <summary>
        /// Default: 20 mins.
        /// </summary>
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("1200000")]
        public int ConversionTimeout {
            // The value is in milliseconds: 1200000 / 1000 = 1200 seconds = 20 minutes. The
            // default applies when configuration gives no value.
            get {
                return ((int)(this["ConversionTimeout"]));
            }
        }
    }
}
