/*
 * Holds the wizard's proxy configuration as change-notifying properties, loaded from a
 * ZalroNexObjectEx store and the credential controller when constructed and written back to both
 * by Save. The constructor resets IsDirty once loading ends, so the object starts out unmodified,
 * and Save resets it again after persisting. CreateProxy turns the current values into an
 * IWebProxy for a target URL. It chooses between an auto-configuration script and a manual
 * host:port, each with or without credentials. IsPacScriptAvailable tells whether the configured
 * mode can be used before websites are tested, and Violation is where callers record test
 * failures.
 */
using System;
using System.Net;
using ElvaRiaPackageUtil.ElvaRiaPackageUtil.Security;
using ElvaRia.Utils;

namespace ElvaRia.Wizard.Library.Proxy
{
    /// <summary>
    /// Proxy settings read from ZalroNexObjectEx and the credential controller at construction and
    /// written back by Save. Violation collects failures from the testing page.
    /// </summary>
    public class ProxySettingsModel : WizardData
    {
        /// <summary>
        /// Created once and only exposed through a getter, so callers can keep the reference; the
        /// testing page clears and refills its contents on each run.
        /// </summary>
        private Violation _violation = new Violation();
        private bool _enabled;
        private bool _bypassLocal;
        private bool _isAutoConfig;
        private string _manualUrl;
        private string _manualPort;
        private string _autoScript;
        private bool _requiredAuthentication;
        private string _userName;
        private string _password;

        public ProxySettingsModel()
        {
            // Values go through the property setters rather than the fields, so change
            // notifications fire during construction too; IsDirty is reset at the end to discount
            // them.
            var proxyObject = new ZalroNex.ZalroNexObjectEx();
            this.Enabled = proxyObject.IsLibraryProxyEnabled();
            this.BypassLocal = proxyObject.IsProxyBypassOnLocal();
            this.IsAutoConfig = proxyObject.IsAutoConfiguratedProxyEnabled();
            this.ManualUrl = proxyObject.GetLibraryProxyHost();
            this.ManualPort = proxyObject.GetLibraryProxyPort();
            this.AutoScript = proxyObject.GetAutoConfiguredScriptFilePath();

            using (var cvCredentialCtr = new CvCredentialController())
            {
                var credential = cvCredentialCtr.GetLibraryPlainCredential();
                // A credential counts only when it has a non-empty user name; otherwise
                // RequiredAuthentication, UserName and Password keep their field defaults of
                // false, null and null.
                if(credential != null && credential.UserName != null && credential.UserName.Length > 0)
                {
                    this.RequiredAuthentication = true;
                    this.UserName = (!string.IsNullOrEmpty(credential.Domain) ? string.Format("{0}\\{1}", credential.Domain, credential.UserName) : credential.UserName);
                    this.Password = credential.Password;
                }
            }

            IsDirty = false;
        }

        /// <summary>
        /// Should show the ProxySettings Screen?
        /// </summary>
        public bool ShowProxySettings { get; set; }

        public bool Enabled
        {
            get
            {
                return _enabled;
            }
            set
            {
                // Notification is raised only on a real change, so assigning the current value
                // raises nothing; every setter below follows the same pattern.
                if (_enabled != value)
                {
                    _enabled = value;
                    OnPropertyChanged("Enabled");
                }
            }
        }

        public bool BypassLocal
        {
            get
            {
                return _bypassLocal;
            }
            set
            {
                if (_bypassLocal != value)
                {
                    _bypassLocal = value;
                    OnPropertyChanged("BypassLocal");
                }
            }
        }

        public bool IsAutoConfig
        {
            get
            {
                return _isAutoConfig;
            }
            set
            {
                if (_isAutoConfig != value)
                {
                    _isAutoConfig = value;
                    OnPropertyChanged("IsAutoConfig");
                }
            }
        }

        public string ManualUrl
        {
            get
            {
                return _manualUrl;
            }
            set
            {
                if (_manualUrl != value)
                {
                    _manualUrl = value;
                    OnPropertyChanged("ManualUrl");
                }
            }
        }

        public string ManualPort
        {
            get
            {
                return _manualPort;
            }
            set
            {
                if (_manualPort != value)
                {
                    _manualPort = value;
                    OnPropertyChanged("ManualPort");
                }
            }
        }

        public string AutoScript
        {
            get
            {
                return _autoScript;
            }
            set
            {
                if (_autoScript != value)
                {
                    _autoScript = value;
                    OnPropertyChanged("AutoScript");
                }
            }
        }

        public bool RequiredAuthentication
        {
            get
            {
                return _requiredAuthentication;
            }
            set
            {
                if (_requiredAuthentication != value)
                {
                    _requiredAuthentication = value;
                    OnPropertyChanged("RequiredAuthentication");
                }
            }
        }

        public string UserName
        {
            get
            {
                return _userName;
            }
            set
            {
                if (_userName != value)
                {
                    _userName = value;
                    OnPropertyChanged("UserName");
                }
            }
        }

        public string Password
        {
            get
            {
                return _password;
            }
            set
            {
                if (_password != value)
                {
                    _password = value;
                    OnPropertyChanged("Password");
                }
            }
        }

        /// <summary>
        /// Read-only reference; failures are recorded by changing HasViolation and Message on the
        /// returned object.
        /// </summary>
        public Violation Violation
        {
            get
            {
                return _violation;
            }
        }

        /// <summary>
        /// Returns null when Enabled is false, or when building the proxy throws, since exceptions
        /// are written to the console and not rethrown. url is passed only to the
        /// auto-configuration calls.
        /// </summary>
        public IWebProxy CreateProxy(string url)
        {
            IWebProxy proxy = null;
            try
            {
                if (Enabled)
                {
                    if (IsAutoConfig)
                    {
                        if (RequiredAuthentication)
                        {
                            proxy = ZalroNex.ZalroNexObject.GetAutoProxy(AutoScript, UserName, Password, BypassLocal, url);
                        }
                        else
                        {
                            try{
                                proxy = ZalroNex.ZalroNexObject.GetAutoProxy(AutoScript, BypassLocal, url);
                            }catch(Exception e){
                                Console.WriteLine(e.ToString());
                            }
                        }
                    }
                    else
                    {
                        // Host and port are joined with a colon, e.g. host H and port 8080 give
                        // H:8080; an empty port still leaves a trailing colon.
                        var proxyUrl = string.Format("{0}:{1}", ManualUrl, ManualPort);
                        if (RequiredAuthentication)
                        {
                            proxy = ZalroNex.ZalroNexObject.GetCustomProxy(proxyUrl, UserName, Password, BypassLocal);
                        }
                        else
                        {
                            proxy = ZalroNex.ZalroNexObject.GetCustomProxy(proxyUrl, BypassLocal);
                        }
                    }
                }
            }
            catch (Exception e)
            {
                Console.WriteLine(e.ToString());
            }
            return proxy;
        }

        /// <summary>
        /// Writes every setting back, including the manual host and port and the script path
        /// whichever mode is active, so the inactive mode's values are kept as well.
        /// </summary>
        public void Save()
        {
            var proxyObject = new ZalroNex.ZalroNexObjectEx();
            proxyObject.SetLibraryProxyEnableStatus(this.Enabled);
            proxyObject.SetProxyBypassOnLocalStatus(this.BypassLocal);
            proxyObject.SetLibraryProxyHost(this.ManualUrl);
            proxyObject.SetLibraryProxyPort(this.ManualPort);
            proxyObject.SetAutoConfiguredProxyEnabledStatus(this.IsAutoConfig);
            proxyObject.SetAutoConfiguredScriptFilePath(this.AutoScript);

            var credentialCtr = new CvCredentialController();
            if(this.RequiredAuthentication)
            {
                credentialCtr.SetLibraryPlainCredential(this.UserName, this.Password);
            }
            else
            {
                // Empty strings clear the stored credential, and the constructor treats an empty
                // user name as no credential, so RequiredAuthentication loads back as false.
                credentialCtr.SetLibraryPlainCredential(String.Empty, String.Empty);
            }
             
            IsDirty = false;
        }

        /// <summary>
        /// Returns true whenever nothing has to be fetched, that is when the proxy is disabled or
        /// in manual mode. In auto mode it returns true only if a request to autoConfigScriptUrl
        /// gets a response, and a null or empty URL or any failure gives false. The result depends
        /// on Enabled and IsAutoConfig, not only on the argument.
        /// </summary>
        public bool IsPacScriptAvailable(string autoConfigScriptUrl)
        {
            bool isAvailable = false;
            WebRequest req = null;
            WebResponse w = null;
            try
            {
                if (Enabled)
                {
                    if (IsAutoConfig)
                    {
                        if (autoConfigScriptUrl != null && autoConfigScriptUrl.Length > 0)
                        {
                            try
                            {
                                req = WebRequest.Create(autoConfigScriptUrl);
                                w = req.GetResponse();
                                isAvailable = true;
                            }
                            catch (Exception)
                            {
                            }
                            finally
                            {
                                // Closing the response and aborting the request release the
                                // connection on both the success path and the failure path.
                                if (w != null)
                                    w.Close();
                                if (req != null)
                                    req.Abort();
                            }
                        }
                    }
                    else
                    {
                        // set proxy manually
                        isAvailable = true;
                    }
                }
                else
                {
                    isAvailable = true;
                }
            }
            catch (Exception)
            {
            }
            return isAvailable;
        }
    }
}
