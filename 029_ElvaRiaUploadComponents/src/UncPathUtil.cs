/*
 * Resolves local paths to UNC form using a map from drive root to UNC path. The static constructor
 * builds the map once from WMI mapped logical disks, then adds any further network drives that
 * DriveInfo reports. Keys look like "Z:\" and are compared case-sensitively. Drives mapped after
 * the type is first used are not seen.
 */
namespace ElvaRia.Upload.Components {
    using System;
    using System.Collections.Generic;
    using System.IO;
    using System.Management;

    public static class UncPathUtil {
        private static Dictionary<string, string> localDriveUncMappings = null;

        static UncPathUtil() {
            localDriveUncMappings = GetLocalDriveUncMappings();
        }

        public static bool IsMappedDrive(string root) {
            return localDriveUncMappings.ContainsKey(root);
        }

        public static string GetUncPath(string root) {
            // Throws KeyNotFoundException for a root that is not in the map, so check
            // IsMappedDrive first.
            return localDriveUncMappings[root];
        }

        /// <summary>
        /// With Z:\ mapped to \\host\share, "Z:\docs\a.txt" becomes "\\host\share\docs\a.txt". A
        /// path already in UNC form comes back as its full path, and a path on an unmapped drive
        /// gives null.
        /// </summary>
        public static string GetUncFullPath(string path) {
            string fullPath = Path.GetFullPath(path);
            Uri uri = new Uri(fullPath);
            if (uri.IsUnc)
                return fullPath;

            // Check UNC
            string rootPath = Path.GetPathRoot(fullPath);
            if (IsMappedDrive(rootPath))
                return Path.Combine(GetUncPath(rootPath), fullPath.Substring(rootPath.Length));

            return null;
        }

        private static Dictionary<string, string> GetLocalDriveUncMappings() {
            Dictionary<string, string> map = new Dictionary<string, string>();

            // WMI exists on Windows only; elsewhere the network drives below are all there is.
            if (Environment.OSVersion.Platform == PlatformID.Win32NT) {
            ManagementObjectSearcher searcher = new ManagementObjectSearcher("root\\CIMV2", "SELECT * FROM Win32_MappedLogicalDisk");
            foreach (ManagementObject share in searcher.Get()) {
                // WMI DeviceID has no trailing backslash, so one is added to match the roots
                // returned by Path.GetPathRoot.
                string drive = share["DeviceID"].ToString() + "\\";
                string unc = share["ProviderName"].ToString();
                // Add throws on a duplicate key. Any exception while building the map escapes the
                // static constructor, and each later use of the type then throws
                // TypeInitializationException.
                map.Add(drive, unc);
            }
            }

            foreach (var info in DriveInfo.GetDrives()) {
                if (info.DriveType == DriveType.Network) {
                    string driveLetter = info.RootDirectory.FullName.TrimEnd('\\') + "\\";
                    // Only drives not already reported by WMI are added, so the WMI provider name
                    // takes precedence.
                    if (!map.ContainsKey(driveLetter)) {
                        string unc = GetLocalDriveUncPath(driveLetter);
                        map.Add(driveLetter, unc);
                    }
                }
            }

            return map;
        }

        private static string GetLocalDriveUncPath(string rootDirPath) {
            int ix = rootDirPath.IndexOf(":");
            string driveLetter = rootDirPath.Substring(0, ix + 1);

            ManagementObject share = new ManagementObject();
            share.Path = new ManagementPath(String.Format("Win32_LogicalDisk='{0}'", driveLetter));
            // A drive that is not a network drive maps to the bare letter, for example "Z:"
            // without the backslash.
            if (Convert.ToUInt32(share["DriveType"]) == 4) // Drive is a network drive
                return Convert.ToString(share["ProviderName"]);
            else
                return driveLetter;
        }
    }
}
