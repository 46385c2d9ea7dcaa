namespace ElvaRia.Player.Ui.Windows.Resources.FrontPagePanels {
    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc. 
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class FrontPageStrings {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        internal FrontPageStrings() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("ElvaRia.Player.Ui.Windows.Resources.FrontPagePanels.FrontPageStrings", typeof(FrontPageStrings).Assembly);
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

        internal static string appTitle {
            get {
                return ResourceManager.GetString("appTitle", resourceCulture);
            }
        }

        internal static string appDescription {
            get {
                return ResourceManager.GetString("appDescription", resourceCulture);
            }
        }

        internal static string infoTitle {
            get {
                return ResourceManager.GetString("infoTitle", resourceCulture);
            }
        }

        internal static string infoDescription {
            get {
                return ResourceManager.GetString("infoDescription", resourceCulture);
            }
        }

        internal static string socialMediaTitle {
            get {
                return ResourceManager.GetString("socialMediaTitle", resourceCulture);
            }
        }

        internal static string socialMediaDescription {
            get {
                return ResourceManager.GetString("socialMediaDescription", resourceCulture);
            }
        }

        internal static string trainingTitle {
            get {
                return ResourceManager.GetString("trainingTitle", resourceCulture);
            }
        }

        internal static string trainingDescription {
            get {
                return ResourceManager.GetString("trainingDescription", resourceCulture);
            }
        }

        internal static string portraitTitleAdministrators {
            get {
                return ResourceManager.GetString("portraitTitleAdministrators", resourceCulture);
            }
        }

        internal static string portraitTitleStudents {
            get {
                return ResourceManager.GetString("portraitTitleStudents", resourceCulture);
            }
        }

        internal static string portraitTitleTeachers {
            get {
                return ResourceManager.GetString("portraitTitleTeachers", resourceCulture);
            }
        }
    }
}
