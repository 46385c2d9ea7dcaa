namespace ElvaRia.Upload.Forms.ServerConnection.Resources {
    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class NetworkPathText {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal NetworkPathText() {
        }
        
        /// <summary>
        ///   Returns the cached ResourceManager instance used by this class.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("ElvaRia.Upload.Forms.ServerConnection.Resources.NetworkPathText", typeof(NetworkPathText).Assembly);
                    resourceMan = temp;
                }
                return resourceMan;
            }
        }
        
        /// <summary>
        ///   Overrides the current thread's CurrentUICulture property for all
        ///   resource lookups using this strongly typed resource class.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Globalization.CultureInfo Culture {
            get {
                return resourceCulture;
            }
            set {
                resourceCulture = value;
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Available.
        /// </summary>
        internal static string AvailablePattern {
            get {
                return ResourceManager.GetString("AvailablePattern", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Disabled.
        /// </summary>
        internal static string DisabledPattern {
            get {
                return ResourceManager.GetString("DisabledPattern", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to An error occurred..
        /// </summary>
        internal static string ErrorOccurred {
            get {
                return ResourceManager.GetString("ErrorOccurred", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to An error occurred: {0}.
        /// </summary>
        internal static string ErrorOccurredPattern {
            get {
                return ResourceManager.GetString("ErrorOccurredPattern", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Found.
        /// </summary>
        internal static string FoundPattern {
            get {
                return ResourceManager.GetString("FoundPattern", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Not accessible.
        /// </summary>
        internal static string NotAccessiblePattern {
            get {
                return ResourceManager.GetString("NotAccessiblePattern", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Directory not found.
        /// </summary>
        internal static string NotFoundDirectoryPattern {
            get {
                return ResourceManager.GetString("NotFoundDirectoryPattern", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to File not found.
        /// </summary>
        internal static string NotFoundFilePattern {
            get {
                return ResourceManager.GetString("NotFoundFilePattern", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Searching....
        /// </summary>
        internal static string SearchingPattern {
            get {
                return ResourceManager.GetString("SearchingPattern", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to The network paths this server shares with the clients..
        /// </summary>
        internal static string SectionDescriptionLocalServer {
            get {
                return ResourceManager.GetString("SectionDescriptionLocalServer", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to The network paths of the server..
        /// </summary>
        internal static string SectionDescriptionRemoteServer {
            get {
                return ResourceManager.GetString("SectionDescriptionRemoteServer", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to The server does not allow remote access to its network paths..
        /// </summary>
        internal static string SectionDescriptionRemoteServerFailed {
            get {
                return ResourceManager.GetString("SectionDescriptionRemoteServerFailed", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Unknown.
        /// </summary>
        internal static string UnknowPattern {
            get {
                return ResourceManager.GetString("UnknowPattern", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Validating....
        /// </summary>
        internal static string ValidatingPattern {
            get {
                return ResourceManager.GetString("ValidatingPattern", resourceCulture);
            }
        }
    }
}
