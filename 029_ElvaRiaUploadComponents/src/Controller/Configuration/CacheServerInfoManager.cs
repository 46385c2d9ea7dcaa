/*
 * Reads and writes this machine's default cache server address, choosing the source once per
 * process from whether CvNetEx reports the local host as the library server. On that server host
 * the address is kept in the HKLM registry value CacheServerAddress. TryUpdateCacheServerAddress
 * writes the local host name or IPv4 address there when forced to, or when no address is stored
 * yet. Instances carry only a disposed flag, while the host check and lookups are static.
 */
using System;
using System.Net;
using System.Net.Sockets;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;
using Microsoft.Win32;
using System.DirectoryServices.ActiveDirectory;

namespace ElvaRia.Upload.Components.Controller.Configuration
{
    public class CacheServerInfoManager:IDisposable
    {
        /// <summary>
        /// Set by the static constructor before any member runs; when true, reads come from the
        /// registry and writes are allowed.
        /// </summary>
        static bool hostInServer = false;

        static CacheServerInfoManager()
        {
            // CvNetEx is disposed right after the single check, and its result is kept in
            // hostInServer for the life of the type.
            using (CvNetEx cvNetEx = new CvNetEx())
            {
                hostInServer = cvNetEx.IsLocalLibraryServer();
            }
        }

        bool disposed;
        public CacheServerInfoManager()
        {
            this.disposed = false;
        }

        ~CacheServerInfoManager()
        {
            this.Dispose(false);
        }

        public bool Disposed
        {
            get { return this.disposed; }
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The object holds nothing to release, so both the Dispose and finalizer paths only mark
        /// it disposed; a second call changes nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                this.disposed = true;
            }
        }

        public static Domain GetComputerDomain()
        {
            // Any failure, such as a machine not joined to a domain, is logged and turned into
            // null, which GetDefaultHostName reads as "no domain".
            try
            {
                return Domain.GetComputerDomain();
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, "Fail to get computer domain", "{7F14D6D5-6BE4-4794-AB93-BE308ED33B3D}");

                return null;
            }
        }

        public static String GetDefaultHostName()
        {
            IPHostEntry host = Dns.GetHostEntry(Dns.GetHostName());
            String defaultHostName=host.HostName;
            if (GetComputerDomain() == null)
            {
                foreach (IPAddress ipaddress in host.AddressList)
                {
                    if (ipaddress.AddressFamily == AddressFamily.InterNetwork)
                    {
                        defaultHostName = ipaddress.ToString();
                        break;
                    }
                }
            }

            return defaultHostName;
        }

        public bool TryUpdateCacheServerAddress(bool updateToDefaultHostIP)
        {
            //whether can update cache server address
            String cacheServerAddress = this.GetDefaultCacheServerAddress();

            // A forced update overwrites any stored value; otherwise only a missing or empty
            // address (null from the registry) is filled in. Returns true only when a write was
            // made.
            if (updateToDefaultHostIP || String.IsNullOrEmpty(cacheServerAddress))
            {
                String defaultHostName = CacheServerInfoManager.GetDefaultHostName();
                this.SetDefaultCacheServerAddress(defaultHostName);

                return true;
            }

            return false;
        }

        public String GetDefaultCacheServerAddress()
        {
            String cacheServerAddress=null;

            if (CacheServerInfoManager.hostInServer == true)
            {
                //if it is the service host, retrieve value from registry
                cacheServerAddress = GetCacheServerAddressFromRegistry();
            }
            else
            {
                cacheServerAddress=this.GetCacheServerAddressFromXml();
            }

            return cacheServerAddress;
        }

        public void SetDefaultCacheServerAddress(String cacheServerAddress)
        {
            if (CacheServerInfoManager.hostInServer == false)
            {
                throw new Exception("Cache server address can only be set in the service host.");
            }

            const String SUB_KEY = @"SOFTWARE\ElvaRia\ElvaRia Home";
            // CreateSubKey opens the key if it already exists, so repeated calls overwrite the
            // same value. SUB_KEY must match the path read by GetCacheServerAddressFromRegistry.
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(SUB_KEY))
            {
                if (key == null)
                {
                    throw new Exception(String.Format("Cannot create registry entry {0} for default cache server address.", SUB_KEY));
                }

                key.SetValue("CacheServerAddress", cacheServerAddress);
            }

        }

        private String GetCacheServerAddressFromRegistry()
        {
            const String SUB_KEY = @"SOFTWARE\ElvaRia\ElvaRia Home";
            // Opened read-only. A missing key or value yields null rather than an exception, and a
            // non-string value is returned via ToString.
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(SUB_KEY, false))
            {
                if (key != null)
                {
                    Object cacheServerAddress = key.GetValue("CacheServerAddress");
                    if (cacheServerAddress != null)
                    {
                        return cacheServerAddress.ToString();
                    }
                }
            }

            //return null if retrieve nothing
            return null;
        }

        private String GetCacheServerAddressFromXml()
        {
            throw new NotImplementedException("Cannot get default cache server address from non-service host.");
        }
    }
}
