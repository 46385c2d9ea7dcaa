namespace ElvaRia.Wizard.Properties {
    
    
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "11.0.0.0")]
    internal sealed partial class Settings : global::System.Configuration.ApplicationSettingsBase {
        
        private static Settings defaultInstance = ((Settings)(global::System.Configuration.ApplicationSettingsBase.Synchronized(new Settings())));
        
        public static Settings Default {
            get {
                return defaultInstance;
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("Activation Wizard for ElvaRia Publisher")]
        public string WizardTitle {
            get {
                return ((string)(this["WizardTitle"]));
            }
        }
        
        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("ElvaRia Wizard")]
        public string WizardWindowTitle {
            get {
                return ((string)(this["WizardWindowTitle"]));
            }
        }

        [global::System.Configuration.ApplicationScopedSettingAttribute()]
        [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
        [global::System.Configuration.DefaultSettingValueAttribute("False")]
        public bool Navigatable {
            get {
                return ((bool)(this["Navigatable"]));
            }
        }

        private void SettingChangingEventHandler(object sender, global::System.Configuration.SettingChangingEventArgs e) {
        }
        
        private void SettingsSavingEventHandler(object sender, global::System.ComponentModel.CancelEventArgs e) {
        }

        public string GetFullPath(string path) {
            string fullPath = System.Environment.ExpandEnvironmentVariables(path);
            if (!ElvaRia.IO.LongPath.IsPathRooted(fullPath)) {
                fullPath = ElvaRia.IO.LongPath.Combine(ElvaRia.IO.LongPath.GetDirectoryName(System.Reflection.Assembly.GetEntryAssembly().Location), fullPath);
            }
            return fullPath;
        }
    }
}
