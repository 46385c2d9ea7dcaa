/*
 * Reports drive details as Drive objects and checks whether a path is fully qualified. GetDrives
 * lists ready fixed drives, and GetDrive describes the drive holding a given directory. IsFullPath
 * runs a chain of checks in which the first failing one returns false.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;

namespace ElvaRia.LocalCache.Common.Utils.DirectoryHelper
{
    public static class DirectoryHelper
    {
        public static IEnumerable<Drive> GetDrives()
        {
            return DriveInfo.GetDrives()
                .Where(d => d.DriveType == DriveType.Fixed)
                .Where(d => d.IsReady)
                .Select(ToDrive);
        }

        /// <summary>
        /// Reading the sizes in ToDrive throws if this drive is not ready; GetDrives avoids that by
        /// filtering such drives out.
        /// </summary>
        public static Drive GetDrive(DirectoryInfo directoryInfo)
        {
            return ToDrive(new DriveInfo(directoryInfo.Root.FullName));
        }

        private static Drive ToDrive(DriveInfo d)
        {
            // TotalFreeSpace takes AvailableFreeSpace, the space open to the current user. For
            // GetDrives results IsNetworkDrive is always false, since only fixed drives pass its
            // filter.
            return new Drive
            {
                Name = d.Name,
                TotalFreeSpace = d.AvailableFreeSpace,
                TotalSize = d.TotalSize,
                VolumeLabel = d.VolumeLabel,
                IsNetworkDrive = d.DriveType == DriveType.Network,
            };
        }

        /// <summary>
        /// Accepts only paths whose root includes a separator, such as "C:\data" or a UNC share.
        /// "\data", "C:data" and relative paths return false; on Unix "/data" is full. Empty or
        /// whitespace input throws.
        /// </summary>
        public static bool IsFullPath(string path)
        {
            if (string.IsNullOrWhiteSpace(path))
            {
                throw new ArgumentNullException(nameof(path));
            }

            // Invalid characters yield false here instead of an exception from the Path calls that
            // follow.
            if (path.IndexOfAny(Path.GetInvalidPathChars().ToArray()) > -1)
            {
                return false;
            }

            if (!Path.IsPathRooted(path))
            {
                return false;
            }

            var pathRoot = Path.GetPathRoot(path);
            // On Windows this rejects a root that is only a separator, which has no drive letter.
            if (Path.DirectorySeparatorChar == '\\' && pathRoot.Equals(Path.DirectorySeparatorChar.ToString(), StringComparison.Ordinal))
            {
                return false;
            }

            // This rejects drive-relative roots, which are a drive letter and colon with no
            // separator.
            if (!pathRoot.Contains(Path.DirectorySeparatorChar.ToString()))
            {
                return false;
            }

            return true;
        }

    }

    public class Drive
    {
        public string Name { get; set; }
        public long TotalFreeSpace { get; set; }
        public long TotalSize { get; set; }
        public string VolumeLabel { get; set; }
        public bool IsNetworkDrive { get; set; }
    }
}
