namespace ElvaRia.Player.Ui.Windows.Resources.FrontPagePanels {
    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc. The urls point at a local address.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class FrontPageUrls {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        internal FrontPageUrls() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("ElvaRia.Player.Ui.Windows.Resources.FrontPagePanels.FrontPageUrls", typeof(FrontPageUrls).Assembly);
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

        internal static string appDescription {
            get {
                return ResourceManager.GetString("appDescription", resourceCulture);
            }
        }

        internal static string appPlate {
            get {
                return ResourceManager.GetString("appPlate", resourceCulture);
            }
        }

        internal static string infoDescription {
            get {
                return ResourceManager.GetString("infoDescription", resourceCulture);
            }
        }

        internal static string infoPlate {
            get {
                return ResourceManager.GetString("infoPlate", resourceCulture);
            }
        }

        internal static string onlinePlate {
            get {
                return ResourceManager.GetString("onlinePlate", resourceCulture);
            }
        }

        internal static string socialMedia {
            get {
                return ResourceManager.GetString("socialMedia", resourceCulture);
            }
        }

        internal static string socialMediaPlateFacebook {
            get {
                return ResourceManager.GetString("socialMediaPlateFacebook", resourceCulture);
            }
        }

        internal static string socialMediaPlateLinkedIn {
            get {
                return ResourceManager.GetString("socialMediaPlateLinkedIn", resourceCulture);
            }
        }

        internal static string socialMediaPlateTwitter {
            get {
                return ResourceManager.GetString("socialMediaPlateTwitter", resourceCulture);
            }
        }

        internal static string socialMediaPlateYouTube {
            get {
                return ResourceManager.GetString("socialMediaPlateYouTube", resourceCulture);
            }
        }

        internal static string trainingDescription {
            get {
                return ResourceManager.GetString("trainingDescription", resourceCulture);
            }
        }

        internal static string trainingPortraitAdministrators {
            get {
                return ResourceManager.GetString("trainingPortraitAdministrators", resourceCulture);
            }
        }

        internal static string trainingPortraitStudents {
            get {
                return ResourceManager.GetString("trainingPortraitStudents", resourceCulture);
            }
        }

        internal static string trainingPortraitTeachers {
            get {
                return ResourceManager.GetString("trainingPortraitTeachers", resourceCulture);
            }
        }
    }
}
