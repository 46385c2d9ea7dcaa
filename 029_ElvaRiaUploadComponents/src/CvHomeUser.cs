/*
 * Keeps the account name, password and related settings of one machine in the local-machine
 * registry, and checks or updates them against a remote account service through CvHomeAdmin.
 * Construction clears every field and fetches the current web proxy. It then loads the wireless
 * licence, the credentials (Home key, then the legacy Library key, then HomeConfigureManager) and
 * the cache server address, and finally derives the account-type flags from what was loaded.
 * LoadRemoteSetting and LoadSecuritySettingFromHome validate the loaded credentials remotely and
 * copy the returned options back, while SaveRemoteHomeSettingInfo sends local options up on a
 * worker thread. The cache, wireless and binary-data properties go to the registry on every get
 * and set instead of caching a value.
 */
using System;
using System.Security.Permissions;
using System.Collections.Generic;
using Microsoft.Win32;
using ElvaRia.Upload.Components.Net;
using ElvaRia.Upload.Components.Controller.Configuration;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;
using System.Threading;
using System.Net;
using ElvaRia.Upload.Components.au.com.elvaria.home;

namespace ElvaRia.Upload.Components {
    /// <summary>
    /// Holds the account credentials and settings for this machine. Reads and writes them under
    /// HKLM "SOFTWARE\ElvaRia\ElvaRia Home" and the legacy "ElvaRia Library" key, and checks
    /// them against the online service. Construction reads the registry at once, so it needs rights
    /// to read and create those keys.
    /// </summary>
    public class CvHomeUser : IDisposable {

        /// <summary>
        /// Set once by the static constructor from CvNetEx.IsLocalLibraryServer. When true,
        /// SaveAuthenticationInfoToLocal also writes the credentials through HomeConfigureManager,
        /// and the cache-address loader tries the registry before the XML path.
        /// </summary>
        private static bool blIsLibraryServer = false;
        // public constants
        public const string DEFAULT_ACCOUNT_NAME = "Default";
        /// <summary>
        /// Set to true by Dispose(bool), reset by Initilize and read through Disposed.
        /// </summary>
        private bool blDisposed;
        /// <summary>
        /// Indicates if the current instace is disposed.
        /// </summary>
        public bool Disposed {
            get { return this.blDisposed; }
        }
        // network account
        private AccountType intUserType = AccountType.Unknown;

        /// <summary>
        /// Home user name.
        /// </summary>
        public string UserName {
            get { return this.strUserName; }
            set {
                // Null is stored as an empty string, so AnalyzeUserType's Length checks and the
                // registry writes in SaveAuthenticationInfoToLocal get a real string.
                if (value == null) {
                    this.strUserName = string.Empty;
                } else {
                    this.strUserName = value;
                }
            }
        }

        /// <summary>
        /// Home password.
        /// </summary>
        public string Password {
            get { return this.strPassword; }
            set {
                // Same null rule as UserName; the plain value is kept in memory and only the
                // CvCrypto form goes to the registry.
                if (value == null) {
                    this.strPassword = string.Empty;
                } else {
                    this.strPassword = value;
                }
            }
        }

        private string strWirelessLicKey = string.Empty;
        /// <summary>
        /// Wireless license key.
        /// </summary>
        public string WirelessLicense {
            get { return this.strWirelessLicKey; }
            set {
                // Null becomes empty before trimming, so "  ABC  " is stored as "ABC" and null as
                // "". LoadRegistryWirelessSettings writes the field directly, so a value loaded
                // from the registry is not trimmed.
                if (value == null) {
                    value = string.Empty;
                }
                this.strWirelessLicKey = value.Trim();
            }
        }

        /// <summary>
        /// 
        /// </summary>
        public bool IsAnonymousEnabled { get; set; }
        /// <summary>
        /// 
        /// </summary>
        public bool IsReferrerEnabled { get; set; }

        #region Properties
        /// <summary>
        /// The load methods and remote calls use these fields directly rather than the properties.
        /// LoadHomeAuthenticationInfoFromXml copies HomeCredential values in without the null
        /// guard, which is why AnalyzeUserType tests for null.
        /// </summary>
        private string strUserName = string.Empty;
        private string strPassword = string.Empty;
        
        // settings
        private List<string> lstAllowedSite = new List<string>();

        /// <summary>
        /// Filled from CvNetEx.GetCurrentProxy in Initilize, and stays null if that lookup throws.
        /// Each remote call copies it onto its CvHomeAdmin before sending, so setting Proxy affects
        /// only later calls.
        /// </summary>
        private IWebProxy hdlProxy = null;

        /// <summary>
        /// Indicates the web proxy used for requesting HTTP services.
        /// </summary>
        public IWebProxy Proxy {
            get { return this.hdlProxy; }
            set { this.hdlProxy = value; }
        }

        /// <summary>
        /// Get/Set the referrer of the authorized videos.
        /// </summary>
        public List<string> AllowedSites {
            // Returns the live list, so callers edit this instance's own data;
            // SaveRemoteHomeSettingInfo sends a ToArray snapshot of it.
            get { return this.lstAllowedSite; }
            set {
                // Null is ignored so the list field is never null, which the lock and Sort in
                // SaveRemoteHomeSettingInfoToLocal rely on.
                if (value != null) {
                    this.lstAllowedSite = value;
                }
            }
        }

        /// <summary>
        /// Indicates if the local cache is enabled.
        /// </summary>
        public bool IsLocalCacheEnabled {
            // The get opens the Home key read-only and reports true when that key is missing; the
            // set creates the key and throws when it cannot. Nothing is cached, so two gets can
            // differ if the registry changes in between.
            get { return this.GetLocalCacheEnableStatus(); }
            set { this.SetLocalCacheEnableStatus(value); }
        }

        /// <summary>
        /// Obsoleted. RequestKeepAlive is controlled by ElvaRia.Upload.Components IsWebRequestKeptAlive
        /// </summary>
        /// <remarks></remarks>
        [Obsolete("RequestKeepAlive is controlled by ElvaRia.Upload.Components IsWebRequestKeptAlive", true)]
        public bool IsWebRequestKeptAlive { get; set; }

        /// <summary>
        /// Obsoleted. It is confusing with CacheServerAddress. They are the same thing.
        /// </summary>
        [Obsolete("It is confusing with CacheServerAddress. They are the same thing.", true)]
        public string ServerLocation { get; set; }

        /// <summary>
        /// Returns current user type.
        /// </summary>
        public AccountType CurrentUserType {
            get { return this.intUserType; }
        }

        /// <summary>
        /// Indicates if there is a Home account info saved in this machine.
        /// </summary>
        public bool Exists { get; set; }

        /// <summary>
        /// Indicates if Wireless is enable.
        /// </summary>
        public bool WirelessEnabled {
            // Read and written straight from the Home key's WirelessEnabled value on each access;
            // see GetWirelessEnableStatus for how a missing or odd value reads as enabled.
            get { return this.GetWirelessEnableStatus(); }
            set { this.SetWirelessEnableStatus(value); }
        }

        /// <summary>
        /// Local cache server address.
        /// </summary>
        public string CacheServerAddress { get; set; }

        /// <summary>
        /// 
        /// </summary>
        /// <exception cref="Microsoft.Win32.SecurityException">The user does not have the permissions required to read from the registry key.</exception>
        /// <exception cref="System.UnauthorizedAccessException">The user does not have the necessary registry rights.</exception>
        /// <remarks></remarks>
        public bool IsBinaryDataRemovalEnabled
        {
            // Backed by RemoveBinaryData in the legacy Library key, which even the get creates
            // when absent.
            get { return this.GetBinaryDataMaintenanceStatus(); }
            set { SetBinaryDataMaintenanceStatus(value); }
        }

        #endregion

        /// <summary>
        /// Runs once, before the first instance or static member is used, so every CvHomeUser
        /// shares the same library-server answer.
        /// </summary>
        static CvHomeUser() {
            using (CvNetEx ex = new CvNetEx()) {
                blIsLibraryServer = ex.IsLocalLibraryServer();
            }
        }


        /// <summary>
        /// 
        /// </summary>
        /// <exception cref="System.Security.SecurityException">Attempted to use an invalid Registry key name.</exception>
        /// <remarks></remarks>
        public CvHomeUser() {
            // Initilize must come first: it clears the fields and sets the proxy, and the registry
            // loading then fills the credentials before AnalyzeUserType reads them. Registry
            // errors outside the credential loader are not caught here and propagate from the
            // constructor.
            this.Initilize();
            this.LoadRegistrySettings();
        }

        /// <summary>
        /// 
        /// </summary>
        /// <remarks></remarks>
        public void Dispose() {
            // Dispose(bool) releases nothing and only sets the disposed flag, so calling Dispose
            // more than once is harmless.
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="disposing">The variable is not used.</param>
        /// <remarks></remarks>
        protected void Dispose(bool disposing) {
            if (this.blDisposed == false) {
                // Dispose of resources held by this instance.
            }
            // Note disposing has been done.
            this.blDisposed = true;
        }

        /// <summary>
        /// Resets every field to its empty default so construction starts from a known state. A
        /// failing proxy lookup is logged and leaves the proxy null rather than stopping
        /// construction; a ThreadAbortException is rethrown instead of being logged.
        /// </summary>
        private void Initilize() {
            this.blDisposed = false;
            this.intUserType = AccountType.Unknown;
            this.strWirelessLicKey = string.Empty;
            this.strUserName = string.Empty;
            this.strPassword = string.Empty;
            this.lstAllowedSite = new List<string>();
            this.hdlProxy = null;

            try {
                using (CvNetEx ex = new CvNetEx()) {
                    this.hdlProxy = ex.GetCurrentProxy();
                }
            } catch (ThreadAbortException mex) {
                throw mex;
            } catch (Exception ex) {
                LoggerManager<CvLogger>.RecordMessage(ex, "Error occurred while initializing a home user.", "{8BD5B876-EF27-4be9-A64C-F243F7F4B6ED}");
            }
            // These defaults hold until a remote settings call replaces them; anonymous access and
            // referrer checking are never read from the registry.
            this.Exists = false;
            this.IsAnonymousEnabled = true;
            this.IsReferrerEnabled = false;
        }

        /// <summary>
        /// Writes the name and the CvCrypto form of the password to the Home key, and reports
        /// whether the key could be opened. Any exception is logged and rethrown, unlike
        /// SaveLocalCacheInfoToLocal, which reports failure by returning false.
        /// </summary>
        private bool SaveAuthenticationInfoToLocal() {
            bool op = false;

            try {
                using (RegistryKey rkCvHome = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ElvaRia\ElvaRia Home")) {
                    if (rkCvHome != null) {
                        rkCvHome.SetValue("HomeAccountName", this.strUserName);
                        using (CvCrypto ctObj = new CvCrypto())
                            rkCvHome.SetValue("HomeAccountPassword", ctObj.EncryptTo64BaseString(this.strPassword));
                        op = true;
                    }
                }
                // The legacy Library values are removed only after the Home key write succeeded,
                // so the credentials are never left in neither place.
                if (op) {
                    DeleteOldAuthenticationInfo();
                }

                // Runs whether or not the Home key could be opened, so on a library server the XML
                // copy can be written even when op is false.
                if (blIsLibraryServer) {
                    SaveAuthenticationInfoToXml();
                }

                return op;
            } catch (ThreadAbortException mex) {
                throw mex;
            } catch (Exception ex) {
                LoggerManager<CvLogger>.RecordMessage(ex, "Error occurred while saving the authentication info.", "{B2178D18-549A-47e8-831C-D9CC0EE7D091}");
                throw ex;
            }
        }

        /// <summary>
        /// Passes the plain in-memory password to HomeConfigureManager.SaveCredential, not the
        /// CvCrypto string written to the registry.
        /// </summary>
        private void SaveAuthenticationInfoToXml() {
            using (HomeConfigureManager cm = new HomeConfigureManager()) {
                HomeCredential credential = new HomeCredential();
                credential.UserName = this.strUserName;
                credential.Password = this.strPassword;
                cm.SaveCredential(credential);
            }
        }

        /// <summary>
        /// 
        /// </summary>
        /// <returns></returns>
        /// <exception cref="System.Threading.ThreadAbortException"></exception>
        /// <remarks></remarks>
        private bool SaveLocalCacheInfoToLocal()
        {
            // Returns false when the Home key cannot be opened or any write throws; errors other
            // than ThreadAbortException are logged, never rethrown.
            bool op = true;
            try
            {
                using (RegistryKey rkCvHome = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ElvaRia\ElvaRia Home"))
                {
                    if (rkCvHome != null)
                    {
                        // IsLocalCacheEnabled reads this same registry value, so this rewrites the
                        // stored setting as 1 or 0; after the setter call in
                        // SaveRemoteHomeSettingInfoToLocal, it repeats the value just written.
                        if (this.IsLocalCacheEnabled)
                        {
                            rkCvHome.SetValue("LocalCacheEnabled", 1);
                        }
                        else
                        {
                            rkCvHome.SetValue("LocalCacheEnabled", 0);
                        }

                        // An empty address is skipped, so it never clears an address already
                        // stored; e.g., an empty remote CacheServerLocation leaves the old
                        // registry value in place.
                        if (!string.IsNullOrEmpty(CacheServerAddress))
                        {
                            rkCvHome.SetValue("CacheServerAddress", CacheServerAddress);
                        }
                    }
                    else
                    {
                        op = false;
                    }
                }

                return op;
            }
            catch (ThreadAbortException mex)
            {
                throw mex;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, "Error occurred while saving the local cache info.", "{8B78A0E3-08C9-4779-BBAF-649CA064953E}");
                return false;
            }
        }

        /// <summary>
        /// Order matters: AnalyzeUserType must run last because it tests the credentials loaded
        /// before it and re-reads WirelessEnabled.
        /// </summary>
        private void LoadRegistrySettings() {
            this.LoadRegistryWirelessSettings();
            this.LoadRegistryHomeSettings();
            this.LoadCacheServerAddressFromRegistry();
            this.AnalyzeUserType();
        }

        [Obsolete("Local cache settings is loaded when necessary.")]
        private void LoadRegistryCacheSetting() {
            // On a non-library server the || short-circuits and the registry address is not read;
            // on a library server the XML path runs only when the registry has no non-empty
            // address.
            if (blIsLibraryServer == false || this.LoadCacheServerAddressFromRegistry() == false) {
                this.LoadCacheServerAddressFromXml();
            }
            using (RegistryKey rkCvHome = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ElvaRia\ElvaRia Home")) {
                if (rkCvHome != null) {
                    int intOn = 0;
                    object objRegValue = null;
                    objRegValue = rkCvHome.GetValue("LocalCacheEnabled");
                    // A missing LocalCacheEnabled value, or one that does not parse as an integer,
                    // is written back as 1; e.g., "on" fails TryParse, 1 is stored and the cache
                    // reads as enabled.
                    if (objRegValue == null) {
                        intOn = 1;
                        rkCvHome.SetValue("LocalCacheEnabled", intOn);
                    } else {
                        if (int.TryParse(objRegValue.ToString(), out intOn) == false) {
                            intOn = 1;
                            rkCvHome.SetValue("LocalCacheEnabled", intOn);
                        }
                    }
                    // The setter writes this value to the registry again.
                    this.IsLocalCacheEnabled = (intOn > 0);
                } else {
                    LoggerManager<CvLogger>.RecordMessage(null, string.Format("Cannot get/create registry while checking whether or not the local cache is enabled. Registry Key: {0}", @"SOFTWARE\ElvaRia\ElvaRia Home"), "{CED07122-8640-4615-BC4D-1AB360ADFFCE}");
                }
            }
        }

        /// <summary>
        /// 
        /// </summary>
        /// <returns></returns>
        /// <exception cref="Microsoft.Win32.SecurityException">The user does not have the required permission.</exception>
        /// <remarks></remarks>
        private bool LoadCacheServerAddressFromRegistry() {
            // Creates the Home key when absent. Returns true only for a non-empty value, which is
            // cast to string, so the value must be stored as a string type; an empty or missing
            // value leaves CacheServerAddress unchanged.
            using (RegistryKey rkLibrary = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ElvaRia\ElvaRia Home")) {
                object objValue = rkLibrary.GetValue("CacheServerAddress");
                if (objValue != null && !string.IsNullOrEmpty(objValue.ToString())) {
                    this.CacheServerAddress = (string)objValue;
                    return true;
                }
            }
            return false;
        }


        /// <summary>
        /// 
        /// </summary>
        /// <returns></returns>
        private bool GetLocalCacheEnableStatus()
        {
            // Defaults to enabled when the Home key does not exist. When it exists, only a
            // positive number from GetIntValue means enabled: 0 gives false, 2 gives true.
            bool enabled = true;

            using (RegistryKey rkCvHome = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\ElvaRia\ElvaRia Home", false))
            {
                if (rkCvHome != null)
                {
                    var key = "LocalCacheEnabled";
                    var value = rkCvHome.GetIntValue(key);
                    enabled= (value > 0);
                }
            }

            return enabled;
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="enabled"></param>
        /// <exception cref="System.Exception">Failed to create ElvaRia online subkey.</exception>
        private void SetLocalCacheEnableStatus(bool enabled)
        {
            // Unlike SetWirelessEnableStatus, which ignores a key it cannot open, this throws, and
            // the exception reaches whoever set IsLocalCacheEnabled.
            using (RegistryKey rkCvHome = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ElvaRia\ElvaRia Home"))
            {
                if (rkCvHome == null)
                {
                    throw new Exception("Failed to create ElvaRia Online registry key.");
                }
                var key = "LocalCacheEnabled";
                var value = enabled ? 1 : 0;
                rkCvHome.SetValue(key, value);
            }
    }

        /// <summary>
        /// 
        /// </summary>
        /// <returns></returns>
        /// <exception cref="Microsoft.Win32.SecurityException">The user does not have the permissions required to read from the registry key.</exception>
        /// <exception cref="System.UnauthorizedAccessException">The user does not have the necessary registry rights.</exception>
        /// <remarks></remarks>
        private bool GetBinaryDataMaintenanceStatus()
        {
            using (RegistryKey rkCvLibrary = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ElvaRia\ElvaRia Library"))
            {
                if (rkCvLibrary != null)
                {
                    // The default 0 means a missing value reads as disabled; the unboxing cast
                    // needs a DWORD value, so a string or QWORD stored here throws
                    // InvalidCastException.
                    int deletionEnabled = (int)rkCvLibrary.GetValue("RemoveBinaryData", 0);
                    return (deletionEnabled > 0);
                }
                else
                {
                    LoggerManager<CvLogger>.RecordMessage(null, string.Format("Cannot get/create registry while getting binary data maintenance status. Registry Key: {0}", @"SOFTWARE\ElvaRia\ElvaRia Library"), "{E7B07CAA-30B5-4748-8861-948E264D12CD}");
                }
            }
            return false;
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="binaryRemovalEnabled"></param>
        /// <remarks></remarks>
        private void SetBinaryDataMaintenanceStatus(bool binaryRemovalEnabled)
        {
            using (RegistryKey rkCvLibrary = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ElvaRia\ElvaRia Library"))
            {
                if (rkCvLibrary != null)
                {
                    // Stored as DWORD 1 or 0, the shape that the int cast in
                    // GetBinaryDataMaintenanceStatus expects.
                    var value = binaryRemovalEnabled ? 1 : 0;
                    rkCvLibrary.SetValue("RemoveBinaryData", value);
                }
                else
                {
                    // A key that cannot be opened is only logged, so the setter returns without
                    // error and the old value stays.
                    LoggerManager<CvLogger>.RecordMessage(null, string.Format("Cannot get/create registry while setting binary data maintenance status. Registry Key: {0}", @"SOFTWARE\ElvaRia\ElvaRia Library"), "{28691CED-EF77-404E-9B23-E8ECD0638FB3}");
                }
            }
        }

        /// <summary>
        /// 
        /// </summary>
        /// <remarks></remarks>
        private bool LoadCacheServerAddressFromXml() {
            return false;
        }


        /// <summary>
        /// 
        /// </summary>
        /// <remarks></remarks>
        private void SaveCacheServerAddressToXml() {
        }

        /// <summary>
        /// 
        /// </summary>
        /// <exception cref="Microsoft.Win32.SecurityException">The user does not have the permissions required to read from the registry key.</exception>
        /// <remarks></remarks>
        private void LoadRegistryWirelessSettings() {

            // Creates the legacy Library key if absent; a missing WirelessLicence value gives an
            // empty key. The cast expects a string value.
            using (RegistryKey rkCvLibrary = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ElvaRia\ElvaRia Library")) {
                if (rkCvLibrary != null) {
                    this.strWirelessLicKey = (string)rkCvLibrary.GetValue("WirelessLicence", string.Empty);
                } else {
                    LoggerManager<CvLogger>.RecordMessage(null, string.Format("Cannot get/create registry while getting the Wireless license key info. Registry Key: {0}", @"SOFTWARE\ElvaRia\ElvaRia Library"), "{72B3824B-7958-4a6a-AFF9-D5B7B2E69879}");
                }
            }
        }

        private void LoadRegistryHomeSettings() {
            // The registry is read first. The XML is read only when the registry gives no
            // credentials.
            if (this.LoadHomeAuthenticationInfoFromRegistry() == false) {
                this.LoadHomeAuthenticationInfoFromXml();
            }
        }

        /// <summary>
        /// 
        /// </summary>
        /// <returns></returns>
        /// <exception cref="Microsoft.Win32.SecurityException">The user does not have the permissions required to read from the registry key.</exception>
        /// <exception cref="System.Security.Cryptography.CryptographicException">An error occurred when trying to decrypt the Data.</exception>
        /// <remarks></remarks>
        private bool LoadHomeAuthenticationInfoFromRegistry() {
            // Reads in two stages, each with its own try, so an error in the Home stage is logged
            // and the Library stage still runs. Returns true when the Home stage leaves a
            // non-empty name or password, or when the Library key opens, even if its values are
            // empty. Returns false only when both stay empty and the Library key cannot be opened
            // or throws.
            try {
                using (RegistryKey rkCvHome = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ElvaRia\ElvaRia Home")) {
                    if (rkCvHome != null) {
                        this.strUserName = (string)rkCvHome.GetValue("HomeAccountName", string.Empty);
                        this.strPassword = (string)rkCvHome.GetValue("HomeAccountPassword", string.Empty);
                        using (CvCrypto ctObj = new CvCrypto()) {
                            this.strPassword = ctObj.Decrypt64BaseString(this.strPassword);
                        }
                    } else {
                        LoggerManager<CvLogger>.RecordMessage(null, string.Format("Cannot get/create registry while getting the user info. Registry Key: {0}", @"SOFTWARE\ElvaRia\ElvaRia Home"), "{39257EAA-ACD6-49b6-99D8-BF7EB8D7FA70}");
                    }
                }
            } catch (ThreadAbortException mex) {
                throw mex;
            } catch (Exception ex) {
                LoggerManager<CvLogger>.RecordMessage(ex, "Error occurred while getting file upload account username/password from registry key.", "{B0D73780-49B9-4b49-AECB-1A89BF6914DF}");
            }

            try {
                // Fall back to the legacy Library registry key.
                if (string.IsNullOrEmpty(this.strUserName) && string.IsNullOrEmpty(this.strPassword)) {
                    // Reached only when both the name and the password are empty; one non-empty
                    // value counts as found and skips the Library key.
                    using (RegistryKey rkCvLibrary = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ElvaRia\ElvaRia Library")) {
                        if (rkCvLibrary != null) {
                            this.strUserName = (string)rkCvLibrary.GetValue("HomeManagerName", string.Empty);
                            this.strPassword = (string)rkCvLibrary.GetValue("HomeManagerPassword", string.Empty);
                            using (CvCrypto ctObj = new CvCrypto()) {
                                this.strPassword = ctObj.Decrypt64BaseString(this.strPassword);
                            }
                            return true;
                        } else {
                            LoggerManager<CvLogger>.RecordMessage(null, string.Format("Cannot get/create registry while getting the user info. Registry Key: {0}", @"SOFTWARE\ElvaRia\ElvaRia Library"), "{69DAC388-9BD0-44bf-9E55-415D2743FEC2}");
                        }
                    }
                } else {
                    return true;
                }
            } catch (ThreadAbortException mex) {
                throw mex;
            } catch (Exception ex) {
                LoggerManager<CvLogger>.RecordMessage(ex, "Error occurred while getting file upload account username/password from Library registry key.", "{CB7751EF-87B7-400f-81EF-0DA649AE095D}");
            }

            return false;
        }

        /// <summary>
        /// Fills the credentials from HomeConfigureManager only when both are still empty; a null
        /// credential leaves them empty, and its values are copied without a null check.
        /// </summary>
        private void LoadHomeAuthenticationInfoFromXml() {
            if (string.IsNullOrEmpty(this.strUserName) && string.IsNullOrEmpty(this.strPassword)) {
                using (HomeConfigureManager cm = new HomeConfigureManager()) {
                    HomeCredential credential = cm.GetCredential();
                    if (credential != null) {
                        this.strUserName = credential.UserName;
                        this.strPassword = credential.Password;
                    }
                }
            }
        }


        /// <summary>
        /// DeleteValue with false does not throw when a value is absent, so repeated calls succeed.
        /// Returns true even when the key cannot be opened; SaveAuthenticationInfoToLocal does not
        /// use the result.
        /// </summary>
        private bool DeleteOldAuthenticationInfo() {
            try {
                using (RegistryKey rkCvLibrary = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ElvaRia\ElvaRia Library")) {
                    if (rkCvLibrary != null) {
                        rkCvLibrary.DeleteValue("HomeManagerName", false);
                        rkCvLibrary.DeleteValue("HomeManagerPassword", false);
                    }
                }
                return true;
            } catch (ThreadAbortException mex) {
                throw mex;
            } catch (Exception ex) {
                LoggerManager<CvLogger>.RecordMessage(ex, "Error occurred while deleting old Home aunthentication info.", "{FB75CCC9-5F6E-4ee2-88FC-52787883671B}");
                return false;
            }
        }

        /// <summary>
        /// 
        /// </summary>
        /// <remarks></remarks>
        private bool SaveRemoteHomeSettingInfoToLocal(Settings settings) {
            // Persists a validated remote Settings object in this order: credentials, then the
            // anonymous and referrer flags in memory, then the cache flag and address in the
            // registry, and finally the allowed sites. Any exception is logged and rethrown, so a
            // failure part way leaves the earlier steps applied.
            bool op = false;
            try {
                // Save the current authentication settings.
                this.SaveAuthenticationInfoToLocal();


                // Save the settings to the secuirty options.
                this.IsAnonymousEnabled = settings.Options.IsAnonymousEnabled;
                this.IsReferrerEnabled = settings.Options.IsReferrerEnabled;

                // The setter writes LocalCacheEnabled at once and throws if the Home key cannot be
                // created. SaveLocalCacheInfoToLocal then rewrites it with the address, and its
                // return value is not used, so a failed write there does not stop the method.
                this.IsLocalCacheEnabled = settings.Options.IsCacheEnabled;
                this.CacheServerAddress = settings.Options.CacheServerLocation;
                this.SaveLocalCacheInfoToLocal();


                // Save the referrers
                Referrers referrers = settings.Referrers;
                // A null Referrers leaves the previous list in place; otherwise the list is
                // refilled in place under a lock on the list instance, so holders of AllowedSites
                // see the new contents.
                if (referrers != null) {
                    // Clear the original data.
                    lock (this.lstAllowedSite) {
                        this.lstAllowedSite.Clear();
                        // Collect the site urls.
                        foreach (Referrer item in referrers.Allowed) {
                            this.lstAllowedSite.Add(item.Url);
                        }
                    }
                }
                // Sorts with the default string comparer whether or not referrers came back; e.g.,
                // [b.example, a.example] becomes [a.example, b.example].
                this.lstAllowedSite.Sort();
                this.Exists = true;

                op = true;
            } catch (ThreadAbortException mex) {
                throw mex;
            } catch (Exception ex) {
                LoggerManager<CvLogger>.RecordMessage(ex, "Error occurred while saving setting info.", "{E317938A-F095-469d-9F17-9A1C58CD467F}");
                throw ex;
            }
            return op;
        }

        /// <summary>
        /// Writes 1 unless disabled; when the Home key cannot be opened, the call silently does
        /// nothing.
        /// </summary>
        private void SetWirelessEnableStatus(bool blEnabled) {
            int intOn = 1;
            using (RegistryKey rkCvHome = Registry.LocalMachine.CreateSubKey(@"SOFTWARE\ElvaRia\ElvaRia Home")) {
                if (rkCvHome != null) {
                    if (blEnabled == false) {
                        intOn = 0;
                    }
                    rkCvHome.SetValue("WirelessEnabled", intOn);
                }
            }
        }

        /// <summary>
        /// Enabled is the default: it turns false only when WirelessEnabled exists, parses as an
        /// integer and is at most 0. A missing key or value gives true, "abc" gives true, and "0"
        /// or "-1" gives false.
        /// </summary>
        private bool GetWirelessEnableStatus() {
            bool blOn = true;
            using (RegistryKey rkCvHome = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\ElvaRia\ElvaRia Home", false)) {
                if (rkCvHome != null) {
                    object objOn = rkCvHome.GetValue("WirelessEnabled");
                    int intOn = 1;
                    if (objOn != null && int.TryParse(objOn.ToString(), out intOn) && intOn <= 0) {
                        blOn = false;
                    }
                }
            }
            return blOn;
        }


        /// <summary>
        /// Leaves a non-empty name alone; otherwise takes the name from CvLicense.
        /// </summary>
        private void SetDefaultUserName() {
            // set default user name
            if (string.IsNullOrEmpty(strUserName)) {
                using (CvLicense clicense = new CvLicense()) {
                    this.strUserName = clicense.Name;
                }
            }
        }

        /// <summary>
        /// 
        /// </summary>
        /// <returns></returns>
        /// <exception cref="System.Security.SecurityException"></exception>
        /// <exception cref="System.UnauthorizedAccessException">The application does not have the required </exception>
        /// <exception cref="System.ObjectDisposedException">The object is closed.</exception>
        /// <exception cref="System.IO.IOException">An I/O error occurred.</exception>
        /// <exception cref="System.IO.IsolatedStorage.IsolatedStorageException"></exception>
        /// <remarks></remarks>
        [Obsolete("It shouldn't save the settings without notify the user. Please use LoadRemoteSetting(bool saveSettings, bool throwException) instead.", true)]
        public bool LoadRemoteSetting() {
            // Same as saving the remote settings locally and swallowing errors.
            return LoadRemoteSetting(true, false);
        }

        /// <summary>
        /// Validates the stored name and password remotely, and Exists tracks whether settings came
        /// back. When saveSettings is true they are written locally, and a save failure is either
        /// rethrown or only logged, depending on throwException, without changing the true result.
        /// The Home account flag is then added or removed to match. Errors from the remote call
        /// follow the same throwException rule, returning false when not rethrown, and leave the
        /// flags untouched.
        /// </summary>
        public bool LoadRemoteSetting(bool saveSettings, bool throwException) {
            bool success = true;
            Settings settings = null;

            try {
                // It will not get the additional account. It will only check the Home account information.
                using (CvHomeAdmin svcHome = new CvHomeAdmin()) {
                    // Attach the proxy information from CvHomeUser.
                    svcHome.Proxy = this.hdlProxy;

                    settings = svcHome.ValidateAccountForLibraryInThread(this.strUserName, this.strPassword);
                }

                this.Exists = (settings != null);

                if (settings == null) {
                    LoggerManager<CvLogger>.RecordMessage(null, string.Format("Cannot get Home user info from the remote server. Username: {0}", this.strUserName), "{716DF79E-4B75-45de-B9CB-CAB1C21037E4}");
                    success = false;
                } else {
                    // save the setting into local
                    if (saveSettings) {
                        try {
                            this.SaveRemoteHomeSettingInfoToLocal(settings);
                        } catch (ThreadAbortException mex) {
                            throw mex;
                        } catch (Exception ex) {
                            if (throwException) {
                                throw ex;
                            } else {
                                LoggerManager<CvLogger>.RecordMessage(ex, null, "{028E7A84-AC86-41D1-8D7E-74CB6BC6CFF6}");
                            }
                        }
                    }
                }

                if (success) {
                    this.AddAccountType(AccountType.Home);
                } else {
                    this.RemoveAccountType(AccountType.Home);
                }

                return success;
            } catch (ThreadAbortException mex) {
                throw mex;
            } catch (Exception ex) {
                LoggerManager<CvLogger>.RecordMessage(ex, "Error occurred while loading user info from the remote server.", "{FD73DAEC-2309-4a4c-A67D-4189E90D175C}");
                if (throwException) {
                    throw ex;
                } else {
                    return false;
                }
            }
        }

        /// <summary>
        /// Same remote validation as LoadRemoteSetting, but it keeps only the option values.
        /// Credentials and allowed sites are not saved, and the anonymous and referrer flags stay
        /// in memory, while the IsLocalCacheEnabled setter still writes the registry. Any failure
        /// is logged and returns false without updating the Home flag.
        /// </summary>
        public bool LoadSecuritySettingFromHome() {
            bool op = true;
            Settings settings = null;
            try {
                using (CvHomeAdmin svcHome = new CvHomeAdmin()) {
                    svcHome.Proxy = this.hdlProxy;

                    settings = svcHome.ValidateAccountForLibraryInThread(this.strUserName, this.strPassword);
                }
                if (settings == null) {
                    this.Exists = false;
                    LoggerManager<CvLogger>.RecordMessage(null, string.Format("Failed to load Local Cache Info from Home service. Username: {0}", this.strUserName), "{CBB7D0A8-AD9F-4047-A6AA-96F9EC1BAA82}");
                    op = false;
                } else {
                    // save the setting into local
                    this.Exists = true;
                    this.IsAnonymousEnabled = settings.Options.IsAnonymousEnabled;
                    this.IsReferrerEnabled = settings.Options.IsReferrerEnabled;
                    this.IsLocalCacheEnabled = settings.Options.IsCacheEnabled;
                    this.CacheServerAddress = settings.Options.CacheServerLocation;
                }

                if (op) {
                    this.AddAccountType(AccountType.Home);
                } else {
                    this.RemoveAccountType(AccountType.Home);
                }
            } catch (ThreadAbortException mex) {
                throw mex;
            } catch (Exception ex) {
                LoggerManager<CvLogger>.RecordMessage(ex, "Error occurred while loading Local Cache Info from Home service.", "{DD78B729-F8AA-4C6E-9ADE-087A7FA3114B}");
                return false;
            }

            return op;
        }

        /// <summary>
        /// 
        /// </summary>
        /// <returns></returns>
        /// <exception cref="System.InvalidOperationException">It is unable to deserialize the data.</exception>
        /// <exception cref="System.OutOfMemoryException">The memory is insufficient to serialize the object.</exception>
        /// <exception cref="System.ComponentModel.LicenseException">The license is not a valid license for the control type</exception>
        /// <remarks></remarks>
        public CustomerInfo GetCustomerInfo() {
            // Returns null after logging when the remote call throws, so callers must handle a
            // null result as well as whatever the service returns.
            CustomerInfo customerInfo = null;
            try {
                using (CvHomeAdmin svcHome = new CvHomeAdmin()) {
                    svcHome.Proxy = this.hdlProxy;

                    customerInfo = svcHome.GetCustomerInfoInThread(this.strUserName, this.strPassword);
                }
            } catch (Exception ex) {
                LoggerManager<CvLogger>.RecordMessage(ex, "Error occurred while retrieving customer info from the remote server.", "{C0760F52-CEBB-48D8-8B1B-096AA3EC213B}");
            }
            return customerInfo;
        }

        /// <summary>
        /// 
        /// </summary>
        /// <returns></returns>
        /// <exception cref="System.Security.SecurityException"></exception>
        /// <exception cref="System.UnauthorizedAccessException">The application does not have the required </exception>
        /// <exception cref="System.ObjectDisposedException">The object is closed.</exception>
        /// <exception cref="System.IO.IOException">An I/O error occurred.</exception>
        /// <exception cref="System.IO.IsolatedStorage.IsolatedStorageException"></exception>
        public bool SaveRemoteHomeSettingInfo() {
            // Snapshots the allowed sites first so later list changes do not reach the request.
            // The call runs on a new thread while this thread blocks on the event with no timeout,
            // so the method is synchronous. The result and any exception come back through the
            // captured locals, and an exception is rethrown here. The property getters used in the
            // call, including the registry-backed IsLocalCacheEnabled, run on the worker thread.
            string[] allowedSiteArray = this.lstAllowedSite.ToArray();

            using (CvHomeAdmin svcHome = new CvHomeAdmin()) {
                svcHome.Proxy = this.hdlProxy;
                bool result = false;
                Exception procEx = null;
                // Waiting for the web service operation.
                using (AutoResetEvent signal = new AutoResetEvent(false)) {
                    Thread thdConnectHome = new Thread(
                        new ThreadStart(delegate() {
                            try {
                                result = svcHome.SecuritySettingsForLibraryV2(this.strUserName, this.strPassword, this.IsReferrerEnabled, this.IsAnonymousEnabled, allowedSiteArray, 
                                    this.IsLocalCacheEnabled, this.CacheServerAddress);
                            } 
                            catch (Exception ex) 
                            {
                                procEx = ex;
                            } 
                            finally 
                            {
                                try 
                                {
                                    signal.Set();
                                }
                                catch 
                                {
                                    // Not treat as an error if the main thread is completed.
                                }
                            }
                        })
                    );
                    thdConnectHome.Start();
                    // Returns only after the worker's finally block has called Set, so result and
                    // procEx are final when read below; the event is disposed only after this
                    // wait.
                    signal.WaitOne();
                }

                if (procEx != null)
                {
                    throw procEx;
                }
                return result;
            }
        }


        /// <summary>
        /// 
        /// </summary>
        /// <param name="intNewAccType"></param>
        /// <remarks></remarks>
        public void AddAccountType(AccountType intNewAccType) {
            // Bitwise OR, so adding a flag that is already set leaves the value unchanged.
            this.intUserType = this.intUserType | intNewAccType;
        }

        /// <summary>
        /// 
        /// </summary>
        /// <param name="intExistAccType"></param>
        /// <remarks></remarks>
        public void RemoveAccountType(AccountType intExistAccType) {
            // Subtracts only when the flag is currently set; for a single-bit flag that clears
            // exactly that bit, and removing an absent flag changes nothing.
            if ((this.intUserType & intExistAccType) > 0) {
                this.intUserType = (AccountType)(this.intUserType - intExistAccType);
            }
        }

        /// <summary>
        /// 
        /// </summary>
        /// <remarks></remarks>
        private void AnalyzeUserType() {
            // Rebuilds the flags from scratch. Wireless follows the registry setting, which
            // defaults to enabled, and Home is set only when both name and password are non-null
            // and non-empty; e.g., a name with an empty password gives no Home flag.
            this.intUserType = AccountType.Unknown;

            if (GetWirelessEnableStatus() == true) {
                this.AddAccountType(AccountType.Wireless);
            }

            if (this.strUserName == null | this.strPassword == null) {
                this.RemoveAccountType(AccountType.Home);
            } else {
                if (this.strUserName.Length > 0 & this.strPassword.Length > 0) {
                    this.AddAccountType(AccountType.Home);
                } else {
                    this.RemoveAccountType(AccountType.Home);
                }
            }

        }

    }
}
