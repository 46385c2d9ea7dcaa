using System;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.ServiceProcess;
using Microsoft.Win32;
using ZalroNex;
using ServiceController = ServiceControl.ServiceController;

namespace ElvaRiaPackageUtil
{
    /// <summary>
    /// Locates the library server: its paths and addresses under HKLM SOFTWARE\ElvaRia\ElvaRia Library,
    /// its proxy, and the Windows services of the product. Directory results end with a separator.
    /// </summary>
    public class CvNetEx : IDisposable
    {
        internal const string LIBRARY_KEY_NAME = @"SOFTWARE\ElvaRia\ElvaRia Library";
        private const string DATABASE_FILE_NAME = "CVDB.mdb";

        public CvNetEx()
        {
        }

        public string GetLibraryServerDatabasePath()
        {
            string path = GetLibraryValue("DatabasePath");
            if (string.IsNullOrEmpty(path))
            {
                string appPath = GetLibraryServerExecutableDirPath();
                if (!string.IsNullOrEmpty(appPath))
                    path = appPath + DATABASE_FILE_NAME;
            }
            return path;
        }

        public string GetLibraryServerDataPath()
        {
            return AsDirectory(GetLibraryValue("DataPath"));
        }

        public string GetLibraryServerLocalCachePath()
        {
            return AsDirectory(GetLibraryValue("LocalCachePath"));
        }

        public string GetLibraryServerExecutableDirPath()
        {
            return AsDirectory(GetLibraryValue("LibraryServerAppPath"));
        }

        /// <summary>
        /// The local cache folder of this library server; empty when it has none.
        /// </summary>
        public string GetLocalLibraryServerLocalCacheDataPath()
        {
            return GetLibraryServerLocalCachePath();
        }

        /// <summary>
        /// This machine's address: its first IPv4 network address, else the loopback address.
        /// </summary>
        public IPAddress GetLocalServerIp()
        {
            try
            {
                foreach (IPAddress address in Dns.GetHostAddresses(Dns.GetHostName()))
                {
                    if (address.AddressFamily == AddressFamily.InterNetwork && !IPAddress.IsLoopback(address))
                        return address;
                }
            }
            catch (Exception)
            {
            }
            return IPAddress.Loopback;
        }

        public string GetRemoteServerIP()
        {
            return GetLibraryValue("remoteServerIP");
        }

        public string GetRemoteLibraryServerDataPath(string server)
        {
            return string.Format(@"\\{0}\ElvaRiaData$\", server);
        }

        public string GetRemoteLibraryServerLocalCacheDataPath(string server)
        {
            return string.Format(@"\\{0}\ElvaRiaLocalCache$\", server);
        }

        public string GetRemoteLibraryServerDatabasePath(string server)
        {
            string path = GetLibraryValue("remoteDatabasePath");
            if (string.IsNullOrEmpty(path))
                path = string.Format(@"\\{0}\ElvaRia$\{1}", server, DATABASE_FILE_NAME);
            return path;
        }

        /// <summary>
        /// True when the library database is on this machine, not reached through a share.
        /// </summary>
        public bool IsLocalLibraryServer()
        {
            string path = GetLibraryServerDatabasePath();
            return !string.IsNullOrEmpty(path) && !path.StartsWith(@"\\") && File.Exists(path);
        }

        public IWebProxy GetCurrentProxy()
        {
            if (ZalroNexObject.IsElvaRiaLibraryProxyEnabled())
                return ZalroNexObject.GetElvaRiaLibraryProxy(false);
            // An empty WebProxy sends requests directly (ZalroNexObjectEx.GetEmptyProxy); callers register it as a service.
            return new WebProxy();
        }

        /// <summary>
        /// True when a request through the proxy reaches the product's test site
        /// (ProxyValidator.DefaultTestSite).
        /// </summary>
        public bool IsValidProxy(IWebProxy proxy)
        {
            bool valid = false;
            using (ProxyValidator validator = new ProxyValidator())
            {
                validator.UseLibraryProxy = false;
                validator.PredefinedProxy = proxy;
                validator.ProcessCompleted += (s, e) => valid = true;
                validator.Run();
            }
            return valid;
        }

        /// <summary>
        /// Null when the service is absent or service control is unavailable (the service control manager is the
        /// stand-in of stubs/ServiceControl).
        /// </summary>
        public ServiceController GetServiceController(string name)
        {
            ServiceController controller = null;
            try
            {
                controller = new ServiceController(name);
                ServiceControllerStatus status = controller.Status;
                return controller;
            }
            catch (Exception)
            {
                if (controller != null)
                    controller.Dispose();
                return null;
            }
        }

        /// <summary>
        /// The executable of a Windows service (ImagePath without quotes and arguments), or null.
        /// </summary>
        public string GetServiceExecutableFilePath(string serviceName)
        {
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(@"SYSTEM\CurrentControlSet\Services\" + serviceName, false))
            {
                string imagePath = key == null ? null : Convert.ToString(key.GetValue("ImagePath"));
                if (string.IsNullOrEmpty(imagePath))
                    return null;
                imagePath = Environment.ExpandEnvironmentVariables(imagePath.Trim());
                if (imagePath.StartsWith("\""))
                    return imagePath.Substring(1, imagePath.IndexOf('"', 1) > 0 ? imagePath.IndexOf('"', 1) - 1 : imagePath.Length - 1);
                int exe = imagePath.IndexOf(".exe ", StringComparison.OrdinalIgnoreCase);
                return exe > 0 ? imagePath.Substring(0, exe + 4) : imagePath;
            }
        }

        public void Dispose()
        {
        }

        // One reader at a time: under Mono, closing one handle of a key empties the other open handles of it.
        private static readonly object LibraryKeyLock = new object();

        internal static string GetLibraryValue(string name)
        {
            lock (LibraryKeyLock)
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(LIBRARY_KEY_NAME, false))
            {
                object value = key == null ? null : key.GetValue(name);
                return value == null ? string.Empty : value.ToString();
            }
        }

        private static string AsDirectory(string path)
        {
            if (string.IsNullOrEmpty(path) || path.EndsWith("\\") || path.EndsWith("/"))
                return path;
            return path + Path.DirectorySeparatorChar;
        }
    }

    /// <summary>
    /// Static access to the same library-server values as CvNetEx.
    /// </summary>
    public static class CvNet
    {
        public static string GetLibraryServerDatabasePath()
        {
            using (CvNetEx net = new CvNetEx())
                return net.GetLibraryServerDatabasePath();
        }

        public static string GetLibraryServerDataPath()
        {
            using (CvNetEx net = new CvNetEx())
                return net.GetLibraryServerDataPath();
        }

        public static IWebProxy GetCurrentProxy()
        {
            using (CvNetEx net = new CvNetEx())
                return net.GetCurrentProxy();
        }
    }
}
