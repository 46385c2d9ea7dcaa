using System;
using ElvaRia.Upload.Forms.ServerConnection.Models;
using ElvaRiaPackageUtil;
using Microsoft.Win32;

namespace ElvaRia.Upload.Forms.ServerConnection.Controllers
{
    /// <summary>
    /// The library server settings the dialog shows, in HKLM SOFTWARE\ElvaRia\ElvaRia Library: the
    /// remote-admin flag (AllowRemoteAdmin, 1 or 0), the server name (remoteServerName) and address
    /// (remoteServerIP). A missing value reads as false or empty.
    /// </summary>
    internal class ServerSettingManager : IServerSettingManager
    {
        internal const string ElvaRiaRegistryRootPath = "SOFTWARE\\ElvaRia\\ElvaRia Library";

        private static object GetValue(string name)
        {
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(ElvaRiaRegistryRootPath, false))
            {
                return key == null ? null : key.GetValue(name);
            }
        }

        private static void SetValue(string name, object value, RegistryValueKind kind)
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(ElvaRiaRegistryRootPath))
            {
                key.SetValue(name, value, kind);
            }
        }

        public void SetAllowRemoteAdmin(bool allow)
        {
            SetValue("AllowRemoteAdmin", allow ? 1 : 0, RegistryValueKind.DWord);
        }

        public bool GetAllowRemoteAdmin()
        {
            object value = GetValue("AllowRemoteAdmin");
            int number;
            return value != null && int.TryParse(value.ToString(), out number) && number != 0;
        }

        public void SetServerName(string serverName)
        {
            SetValue("remoteServerName", serverName ?? string.Empty, RegistryValueKind.String);
        }

        public string GetServerName()
        {
            return Convert.ToString(GetValue("remoteServerName")) ?? string.Empty;
        }

        public void SetServerAddress(string serverAddress)
        {
            SetValue("remoteServerIP", serverAddress ?? string.Empty, RegistryValueKind.String);
        }

        public string GetServerAddress()
        {
            return Convert.ToString(GetValue("remoteServerIP")) ?? string.Empty;
        }
    }

    /// <summary>
    /// The publisher's own folders (from the library settings through CvNetEx) and its requests: a
    /// network share to create is handed to whoever handles NetworkShareCreationRequested, and a
    /// saved configuration is announced through PublisherConfigurationChanged.
    /// </summary>
    internal class PublisherSettingManager : IPublisherSettingManager
    {
        public event EventHandler<PublisherSettingEventArgs> NetworkShareCreationRequested;
        public event EventHandler PublisherConfigurationChanged;

        /// <summary>
        /// True only when a handler reports the share created.
        /// </summary>
        public bool RequestCreateNetworkShare(string localDirPath, string sharedDirPath)
        {
            var e = new PublisherSettingEventArgs { LocalDirPath = localDirPath, SharedDirPath = sharedDirPath };
            var handler = NetworkShareCreationRequested;
            if (handler != null)
                handler(this, e);
            return e.Successful;
        }

        public void SignalPublisherConfigurationChanged()
        {
            var handler = PublisherConfigurationChanged;
            if (handler != null)
                handler(this, EventArgs.Empty);
        }

        public bool IsLocalServer()
        {
            using (var cvNetEx = new CvNetEx())
                return cvNetEx.IsLocalLibraryServer();
        }

        public string GetBinaryDirPath()
        {
            using (var cvNetEx = new CvNetEx())
                return cvNetEx.GetLibraryServerDataPath();
        }

        public string GetDatabaseFilePath()
        {
            using (var cvNetEx = new CvNetEx())
                return cvNetEx.GetLibraryServerDatabasePath();
        }

        public string GetLocalCacheDirPath()
        {
            using (var cvNetEx = new CvNetEx())
                return cvNetEx.GetLibraryServerLocalCachePath();
        }
    }
}
