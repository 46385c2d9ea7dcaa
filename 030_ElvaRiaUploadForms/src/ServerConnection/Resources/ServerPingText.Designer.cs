namespace ElvaRia.Upload.Forms.ServerConnection.Resources {
    /// <summary>
    ///   A strongly-typed resource class, for looking up localized strings, etc.
    /// </summary>
    [global::System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "4.0.0.0")]
    [global::System.Diagnostics.DebuggerNonUserCodeAttribute()]
    [global::System.Runtime.CompilerServices.CompilerGeneratedAttribute()]
    internal class ServerPingText {
        
        private static global::System.Resources.ResourceManager resourceMan;
        
        private static global::System.Globalization.CultureInfo resourceCulture;
        
        [global::System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")]
        internal ServerPingText() {
        }
        
        /// <summary>
        ///   Returns the cached ResourceManager instance used by this class.
        /// </summary>
        [global::System.ComponentModel.EditorBrowsableAttribute(global::System.ComponentModel.EditorBrowsableState.Advanced)]
        internal static global::System.Resources.ResourceManager ResourceManager {
            get {
                if (object.ReferenceEquals(resourceMan, null)) {
                    global::System.Resources.ResourceManager temp = new global::System.Resources.ResourceManager("ElvaRia.Upload.Forms.ServerConnection.Resources.ServerPingText", typeof(ServerPingText).Assembly);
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
        ///   Looks up a localized string similar to Ping to {0} succeeded..
        /// </summary>
        internal static string AvailablePattern {
            get {
                return ResourceManager.GetString("AvailablePattern", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Host address is empty..
        /// </summary>
        internal static string HostAddressEmpty {
            get {
                return ResourceManager.GetString("HostAddressEmpty", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Host name is empty..
        /// </summary>
        internal static string HostNameEmpty {
            get {
                return ResourceManager.GetString("HostNameEmpty", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Host {0} not found..
        /// </summary>
        internal static string HostNotFound {
            get {
                return ResourceManager.GetString("HostNotFound", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Invalid server address..
        /// </summary>
        internal static string InvalidServerAddress {
            get {
                return ResourceManager.GetString("InvalidServerAddress", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Invalid server name..
        /// </summary>
        internal static string InvalidServerName {
            get {
                return ResourceManager.GetString("InvalidServerName", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Ping to {0} failed..
        /// </summary>
        internal static string NotAvailablePattern {
            get {
                return ResourceManager.GetString("NotAvailablePattern", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Pinging {0}....
        /// </summary>
        internal static string OperatingPattern {
            get {
                return ResourceManager.GetString("OperatingPattern", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Searching host {0}....
        /// </summary>
        internal static string SearchingHost {
            get {
                return ResourceManager.GetString("SearchingHost", resourceCulture);
            }
        }
        
        /// <summary>
        ///   Looks up a localized string similar to Ping status of {0} unknown..
        /// </summary>
        internal static string UnknownPattern {
            get {
                return ResourceManager.GetString("UnknownPattern", resourceCulture);
            }
        }
    }
}
