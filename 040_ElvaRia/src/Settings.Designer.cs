namespace ElvaRia {
    
    
    [System.CodeDom.Compiler.GeneratedCode("Microsoft.VisualStudio.Editors.SettingsDesigner.SettingsSingleFileGenerator", "10.0.0.0")]
    public sealed partial class Settings : System.Configuration.ApplicationSettingsBase {
        
        private static Settings defaultInstance = ((Settings)(System.Configuration.SettingsBase.Synchronized(new Settings())));
        
        public static Settings Default {
            get {
                return defaultInstance;
            }
        }
        
        [System.Configuration.ApplicationScopedSetting()]
        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Configuration.DefaultSettingValue("True")]
        public bool Enable247Manager {
            get {
                return ((bool)(this["Enable247Manager"]));
            }
        }
        
        [System.Configuration.ApplicationScopedSetting()]
        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Configuration.DefaultSettingValue("True")]
        public bool EnableAccessManager {
            get {
                return ((bool)(this["EnableAccessManager"]));
            }
        }
        
        [System.Configuration.ApplicationScopedSetting()]
        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Configuration.DefaultSettingValue("True")]
        public bool EnableExchange {
            get {
                return ((bool)(this["EnableExchange"]));
            }
        }
        
        [System.Configuration.ApplicationScopedSetting()]
        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Configuration.DefaultSettingValue("True")]
        public bool EnableHomeManager {
            get {
                return ((bool)(this["EnableHomeManager"]));
            }
        }
        
        [System.Configuration.ApplicationScopedSetting()]
        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Configuration.DefaultSettingValue("True")]
        public bool EnableLearningObManager {
            get {
                return ((bool)(this["EnableLearningObManager"]));
            }
        }
        
        [System.Configuration.ApplicationScopedSetting()]
        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Configuration.DefaultSettingValue("True")]
        public bool EnableMediaStore {
            get {
                return ((bool)(this["EnableMediaStore"]));
            }
        }
        
        [System.Configuration.ApplicationScopedSetting()]
        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Configuration.DefaultSettingValue("False")]
        public bool EnableRecorder {
            get {
                return ((bool)(this["EnableRecorder"]));
            }
        }
        
        [System.Configuration.ApplicationScopedSetting()]
        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Configuration.DefaultSettingValue("True")]
        public bool EnableLearningObject {
            get {
                return ((bool)(this["EnableLearningObject"]));
            }
        }
        
        [System.Configuration.ApplicationScopedSetting()]
        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Configuration.DefaultSettingValue("True")]
        public bool EnableWirelessGenerator {
            get {
                return ((bool)(this["EnableWirelessGenerator"]));
            }
        }
        
        [System.Configuration.ApplicationScopedSetting()]
        [System.Diagnostics.DebuggerNonUserCode()]
        [System.Configuration.DefaultSettingValue("True")]
        public bool EnableHomeGenerator {
            get {
                return ((bool)(this["EnableHomeGenerator"]));
            }
        }
    }
}
