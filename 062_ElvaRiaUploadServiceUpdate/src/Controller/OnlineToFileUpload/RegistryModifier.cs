/*
 * Fills values under the Upload service's HKLM registry key from the Home key, one name pair at a
 * time, without replacing values the Upload key already holds. Update copies four values as
 * strings and two as integers. Each copy opens the Upload key with CreateSubKey, which creates the
 * key when it is missing, and opens the Home key read-only. A missing Home key or value leaves the
 * Upload value as it was, and Update catches and drops any exception.
 */
using System;
using System.Linq;
using Microsoft.Win32;
using ElvaRia.Upload.Components;
using ElvaRiaPackageUtil;

namespace ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload
{
    class RegistryModifier : CvServiceProvider, IServiceUpdater
    {
        #region Registry Value Names

        // used by Home
        public const string HOME_REG_KEY = "SOFTWARE\\ElvaRia\\ElvaRia Home";
        public const string HOME_CACHE_SERVER = @"CacheServerAddress";
        public const string HOME_ACCOUNT_NAME = @"HomeAccountName";
        public const string HOME_ACCOUNT_PASSWORD = @"HomeAccountPassword";
        public const string HOME_CONFIGURE_FILE = @"HomeConfigFile";
        public const string HOME_KEEP_AR = @"KeepAR";
        public const string HOME_LOCAL_CACHE_ENABLED = @"LocalCacheEnabled";
        public const string HOME_WEB_REQUEST_KEEP_ALIVE = @"WebRequestKeepAlive";

        // used by Upload
        public const string UPLOAD_REG_KEY = "SOFTWARE\\ElvaRia\\ElvaRia Upload";
        public const string UPLOAD_CACHE_SERVER = @"CacheServerAddress";
        public const string UPLOAD_ACCOUNT_NAME = @"AccountName";
        public const string UPLOAD_ACCOUNT_PASSWORD = @"AccountPassword";
        public const string UPLOAD_CONFIGURE_FILE = @"ConfigureFile";
        public const string UPLOAD_KEEP_AR = @"KeepAR";
        public const string UPLOAD_LOCAL_CACHE_ENABLED = @"LocalCacheEnabled";
        public const string UPLOAD_WEB_REQUEST_KEEP_ALIVE = @"WebRequestKeepAlive";
        #endregion

        #region IServiceUpdater 成员

        public void Update()
        {
            try
            {
                // copy values from Home to Upload if they don't exist
                this.CopyStringValueIfEmpty(HOME_CACHE_SERVER, UPLOAD_CACHE_SERVER);
                this.CopyStringValueIfEmpty(HOME_ACCOUNT_NAME, UPLOAD_ACCOUNT_NAME);
                // The password value is copied in whatever form the Home key stores it; nothing
                // here encrypts or decrypts it.
                this.CopyStringValueIfEmpty(HOME_ACCOUNT_PASSWORD, UPLOAD_ACCOUNT_PASSWORD);
                this.CopyStringValueIfEmpty(HOME_KEEP_AR, UPLOAD_KEEP_AR);

                // These two are handled as numbers, so an Upload value counts as missing when it
                // does not parse as an integer.
                this.CopyIntValueIfEmpty(HOME_LOCAL_CACHE_ENABLED, UPLOAD_LOCAL_CACHE_ENABLED);
                this.CopyIntValueIfEmpty(HOME_WEB_REQUEST_KEEP_ALIVE, UPLOAD_WEB_REQUEST_KEEP_ALIVE);
            }
            catch (Exception)
            {
            }
        }

        /// <summary>
        /// The destination counts as missing when it is absent or its text does not parse as Int32:
        /// an Upload "yes" with a Home 1 writes 1, while an Upload "0" is kept because it parses.
        /// The copied value is written as an int, which the registry stores as a REG_DWORD.
        /// </summary>
        private void CopyIntValueIfEmpty(string srcValueName, string destValueName)
        {
            using (RegistryKey uploadKey = Registry.LocalMachine.CreateSubKey(RegistryModifier.UPLOAD_REG_KEY))
            {
                object orgValueObj = null;
                int orgValue = 0;

                orgValueObj = uploadKey.GetValue(destValueName);
                if (orgValueObj == null || !Int32.TryParse(orgValueObj.ToString(), out orgValue))
                {
                    using (RegistryKey homeKey = Registry.LocalMachine.OpenSubKey(RegistryModifier.HOME_REG_KEY, false))
                    {
                        if (homeKey != null)
                        {
                            orgValueObj = homeKey.GetValue(srcValueName);
                            // A Home value that does not parse, for example "on", leaves the
                            // Upload value untouched.
                            if (orgValueObj != null && Int32.TryParse(orgValueObj.ToString(), out orgValue))
                            {
                                uploadKey.SetValue(destValueName, orgValue);
                            }
                        }
                    }
                }
            }
        }

        /// <summary>
        /// The destination counts as missing when it is absent or empty. The source text is trimmed
        /// and written as a string, so a Home " srv01 " becomes srv01 and a Home DWORD 1 becomes
        /// the string "1".
        /// </summary>
        private void CopyStringValueIfEmpty(string srcValueName, string destValueName)
        {
            using (RegistryKey uploadKey = Registry.LocalMachine.CreateSubKey(RegistryModifier.UPLOAD_REG_KEY))
            {
                object orgValueObj = null;

                orgValueObj = uploadKey.GetValue(destValueName);
                if (orgValueObj == null || string.IsNullOrEmpty(orgValueObj.ToString()))
                {
                    string orgStrValue = null;

                    using (RegistryKey homeKey = Registry.LocalMachine.OpenSubKey(RegistryModifier.HOME_REG_KEY, false))
                    {
                        if (homeKey != null)
                        {
                            orgValueObj = homeKey.GetValue(srcValueName);
                            if (orgValueObj != null)
                            {
                                orgStrValue = orgValueObj.ToString().Trim();
                            }
                        }
                    }

                    // A whitespace-only Home value trims to empty and is not copied.
                    if (!string.IsNullOrEmpty(orgStrValue))
                    {
                        uploadKey.SetValue(destValueName, orgStrValue);
                    }
                }
            }
        }

        #endregion
    }
}
