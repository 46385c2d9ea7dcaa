namespace ElvaRia.Player.Ui.Windows.Resources.FrontPagePanels {
    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc. Colours are "#RRGGBB" codes.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class FrontPageColors {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        internal FrontPageColors() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("ElvaRia.Player.Ui.Windows.Resources.FrontPagePanels.FrontPageColors", typeof(FrontPageColors).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }

        internal static string panelBorderColor {
            get {
                return ResourceManager.GetString("panelBorderColor", resourceCulture);
            }
        }

        internal static string descriptionTitleColor {
            get {
                return ResourceManager.GetString("descriptionTitleColor", resourceCulture);
            }
        }

        internal static string descriptionTextColor {
            get {
                return ResourceManager.GetString("descriptionTextColor", resourceCulture);
            }
        }

        internal static string trainingTitleTextColor {
            get {
                return ResourceManager.GetString("trainingTitleTextColor", resourceCulture);
            }
        }
    }
}
