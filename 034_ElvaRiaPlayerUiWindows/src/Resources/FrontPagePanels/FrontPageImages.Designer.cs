namespace ElvaRia.Player.Ui.Windows.Resources.FrontPagePanels {
    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc. 
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class FrontPageImages {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        internal FrontPageImages() {
        }
        
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("ElvaRia.Player.Ui.Windows.Resources.FrontPagePanels.FrontPageImages", typeof(FrontPageImages).Assembly);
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

        internal static System.Drawing.Bitmap app_icons {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("app_icons", resourceCulture)));
            }
        }

        internal static System.Drawing.Bitmap click_review {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("click_review", resourceCulture)));
            }
        }

        internal static System.Drawing.Bitmap elvaria_online_image_updated {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("elvaria_online_image_updated", resourceCulture)));
            }
        }

        internal static System.Drawing.Bitmap facebook_icon {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("facebook_icon", resourceCulture)));
            }
        }

        internal static System.Drawing.Bitmap linkedin_icon {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("linkedin_icon", resourceCulture)));
            }
        }

        internal static System.Drawing.Bitmap twitter_icon {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("twitter_icon", resourceCulture)));
            }
        }

        internal static System.Drawing.Bitmap youtube_icon {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("youtube_icon", resourceCulture)));
            }
        }

        internal static System.Drawing.Bitmap training_centre_image_admin_3 {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("training_centre_image_admin_3", resourceCulture)));
            }
        }

        internal static System.Drawing.Bitmap training_centre_image_student_3 {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("training_centre_image_student_3", resourceCulture)));
            }
        }

        internal static System.Drawing.Bitmap training_centre_image_teacher_3 {
            get {
                return ((System.Drawing.Bitmap)(ResourceManager.GetObject("training_centre_image_teacher_3", resourceCulture)));
            }
        }
    }
}
