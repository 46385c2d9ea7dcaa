namespace ElvaRia.Upload.Forms.ServerConnection.Resources {
    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class TextStrings {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal TextStrings() {
        }
        
        /// <summary>
        ///   Returns the cached ResourceManager instance used by this class.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("ElvaRia.Upload.Forms.ServerConnection.Resources.TextStrings", typeof(TextStrings).Assembly);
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
        ///   Looks up a localized string similar to OK.
        /// </summary>
        internal static string AcceptCommandText {
            get {
                return ResourceManager.GetString("AcceptCommandText", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Allow remote administration.
        /// </summary>
        internal static string AllowRemoteAdminOptionDescription {
            get {
                return ResourceManager.GetString("AllowRemoteAdminOptionDescription", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Apply.
        /// </summary>
        internal static string ApplyCommandText {
            get {
                return ResourceManager.GetString("ApplyCommandText", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Binary directory path.
        /// </summary>
        internal static string BinaryDirPathTitle {
            get {
                return ResourceManager.GetString("BinaryDirPathTitle", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Browse....
        /// </summary>
        internal static string BrowseCommandText {
            get {
                return ResourceManager.GetString("BrowseCommandText", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Cancel.
        /// </summary>
        internal static string CancelCommandText {
            get {
                return ResourceManager.GetString("CancelCommandText", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Database file path.
        /// </summary>
        internal static string DatabaseFilePathTitle {
            get {
                return ResourceManager.GetString("DatabaseFilePathTitle", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Local cache directory path.
        /// </summary>
        internal static string LocalCacheDirPathTitle {
            get {
                return ResourceManager.GetString("LocalCacheDirPathTitle", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Network paths.
        /// </summary>
        internal static string NetworkPathSectionTitle {
            get {
                return ResourceManager.GetString("NetworkPathSectionTitle", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Refresh.
        /// </summary>
        internal static string RefreshServerStatusCommandText {
            get {
                return ResourceManager.GetString("RefreshServerStatusCommandText", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Server address.
        /// </summary>
        internal static string ServerAddressFieldTitle {
            get {
                return ResourceManager.GetString("ServerAddressFieldTitle", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Server location.
        /// </summary>
        internal static string ServerLocationSectionTitle {
            get {
                return ResourceManager.GetString("ServerLocationSectionTitle", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Server name.
        /// </summary>
        internal static string ServerNameFieldTitle {
            get {
                return ResourceManager.GetString("ServerNameFieldTitle", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Server status.
        /// </summary>
        internal static string ServerStatusSectionTitle {
            get {
                return ResourceManager.GetString("ServerStatusSectionTitle", resourceCulture);
            }
        }
    }
}
