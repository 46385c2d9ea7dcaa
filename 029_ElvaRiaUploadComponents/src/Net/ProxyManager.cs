/*
 * Loads and saves proxy settings as XML and turns them into an IWebProxy for web requests. The
 * default file sits in a Cache\Configuration folder next to the library server database path,
 * resolved once in the static constructor. The credential password is stored encrypted as base64
 * and decrypted in place after loading. Saving encrypts it only for the write and restores the
 * plain value afterwards, so the caller's object stays in plain form. GetProxy picks an
 * auto-configured or manual proxy and attaches credentials.
 */
using System;
using System.Net;
using System.Xml.Serialization;
using System.IO;
using ElvaRiaPackageUtil;
namespace ElvaRia.Upload.Components.Net
{
    public class ProxyManager
    {
        private static string defaultConfigFilePath;

        static ProxyManager()
        {
            using (CvNetEx nEx = new CvNetEx())
            {
                defaultConfigFilePath = Path.Combine(Path.GetDirectoryName(nEx.GetLibraryServerDatabasePath()), "Cache\\Configuration\\ZalroNexConfigure.xml");
            }
        }

        /// <summary>
        /// FileMode.Open throws if the file does not exist.
        /// </summary>
        public static ProxyConfiguration GetProxyConfiguration(string configurationFilePath)
        {
            using (FileStream fs = new FileStream(configurationFilePath, FileMode.Open))
            {
                XmlSerializer serializer = new XmlSerializer(typeof(ProxyConfiguration));
                ProxyConfiguration proxyConfiguration = (ProxyConfiguration)serializer.Deserialize(fs);
                DecryptCredentialFromBase64(proxyConfiguration.LibraryCredential);
                return proxyConfiguration;
            }
        }

        public static ProxyConfiguration GetProxyConfiguration()
        {
            return GetProxyConfiguration(defaultConfigFilePath);
        }

        public static void SaveProxyConfiguration(ProxyConfiguration configuration, string configurationFilePath)
        {
            // FileMode.Create overwrites an existing file.
            using (FileStream fs = new FileStream(configurationFilePath, FileMode.Create))
            {
                PlainCredential credential = configuration.LibraryCredential;
                string plainPassword = credential != null ? credential.Password : null;
                // The password holds its encrypted form only during serialization; the finally
                // block restores the plain value even when serialization fails.
                EncryptCredentialToBase64(credential);
                try
                {
                    XmlSerializer serializer = new XmlSerializer(typeof(ProxyConfiguration));
                    serializer.Serialize(fs, configuration);
                }
                finally
                {
                    if (credential != null) credential.Password = plainPassword;
                }
            }
        }

        public static void SaveProxyConfiguration(ProxyConfiguration configuration)
        {
            string dir = Path.GetDirectoryName(defaultConfigFilePath);
            // Only this overload creates the missing folder; the path overload expects its folder
            // to exist.
            if (System.IO.Directory.Exists(dir) == false)
            {
                System.IO.Directory.CreateDirectory(dir);
            }
            SaveProxyConfiguration(configuration, defaultConfigFilePath);
        }

        private static void EncryptCredentialToBase64(PlainCredential credential)
        {
            if (credential == null) return;
            using (CvCrypto crypto = new CvCrypto())
            {
                credential.Password = crypto.EncryptTo64BaseString(credential.Password);
            }
        }

        private static void DecryptCredentialFromBase64(PlainCredential credential)
        {
            if (credential == null) return;
            using (CvCrypto crypto = new CvCrypto())
            {
                credential.Password = crypto.Decrypt64BaseString(credential.Password);
            }
        }

        /// <summary>
        /// Returns null when configuration is null or UseProxy is false. Explicit credentials apply
        /// when UseDefaultCredential is false and a LibraryCredential exists, and the current
        /// user's default network credentials apply when it is true. Otherwise the proxy gets null
        /// credentials.
        /// </summary>
        public static IWebProxy GetProxy(ProxyConfiguration configuration)
        {
            IWebProxy proxy = null;
            NetworkCredential cred = null;
            if (configuration != null)
            {
                if (configuration.UseProxy == true)
                {
                    if (configuration.UseAutoConfiguredScript == true)
                    {
                        proxy = GetAutoProxy(configuration.AutomaticConfigurationScriptInfo);
                    }
                    else
                    {
                        proxy = GetManualProxy(configuration.ManualProxy);
                    }
                }

                // if use default credential, proxy must use default credential as well.
                if (configuration.UseDefaultCredential == false && configuration.LibraryCredential != null)
                {
                    cred = new NetworkCredential(configuration.LibraryCredential.UserName, configuration.LibraryCredential.Password, configuration.LibraryCredential.Domain);
                }
                else if (configuration.UseDefaultCredential == true)
                {
                    cred = CredentialCache.DefaultNetworkCredentials;
                }

                if (proxy != null)
                {
                    proxy.Credentials = cred;
                }
            }
            return proxy;
        }

        private static IWebProxy GetAutoProxy(AutomaticConfigurationScriptInfo scriptInfo)
        {
            if (scriptInfo == null)
            {
                throw new System.ArgumentNullException("Cannot find automatic configuration script info.");
            }
            return new WebProxy(GenerateAutoScriptUrl(scriptInfo.DomainUrl, scriptInfo.ScriptPath), scriptInfo.BypassOnLocal);
        }

        private static IWebProxy GetManualProxy(ProxyServerInfo serverInfo)
        {
            if (serverInfo == null)
            {
                throw new System.ArgumentNullException("Cannot find proxy server info.");
            }
            // Joins address and port as host:port, e.g. address host and port 8080 give host:8080.
            return new WebProxy(string.Format("{0}:{1}", serverInfo.Address, serverInfo.Port), serverInfo.BypassOnLocal);
        }

        /// <summary>
        /// Asks WinHTTP which proxy the script at scriptUrl picks for domainUrl and returns the
        /// proxy string it reports. The session is closed before the result is checked, and a
        /// failed lookup throws with the last error code.
        /// </summary>
        private static string GenerateAutoScriptUrl(string domainUrl, string scriptUrl)
        {
            IntPtr myHttpSession = IntPtr.Zero;
            Win32Api.WINHTTP_AUTOPROXY_OPTIONS AutoProxyOptions = new Win32Api.WINHTTP_AUTOPROXY_OPTIONS();
            Win32Api.WINHTTP_PROXY_INFO ProxyInfo = new Win32Api.WINHTTP_PROXY_INFO();

            myHttpSession = Win32Api.WinHttpOpen("User", 0, IntPtr.Zero, IntPtr.Zero, 0);

            AutoProxyOptions.dwFlags = 2;
            AutoProxyOptions.dwAutoDetectFlags = 3;
            AutoProxyOptions.lpszAutoConfigUrl = scriptUrl;
            ProxyInfo = new Win32Api.WINHTTP_PROXY_INFO();

            bool response = Win32Api.WinHttpGetProxyForUrl(myHttpSession, domainUrl, ref AutoProxyOptions, ref ProxyInfo);

            Win32Api.WinHttpCloseHandle(myHttpSession);

            if (!response)
            {
                throw new Exception("Error Code : " + Win32Api.GetLastError());
            }
            return ProxyInfo.lpszProxy;
        }
    }
}
