/*
 * Converts a file's full path to UNC form, the same way as the DirectoryInfo version. UNC paths
 * return unchanged, mapped-drive paths are rebuilt on the share's UNC root, and any other path
 * gives null.
 */
using System;
using System.IO;
using System.Management;

namespace ElvaRia.Upload.Components
{
    public static class FileInfoExtension
    {
        public static string GetUncPath(this FileInfo fileInfo)
        {
            var uri = new Uri(fileInfo.FullName);

            if (uri.IsUnc)
            {
                return fileInfo.FullName;
            }
            else
            {
                var driveRootPath = Path.GetPathRoot(fileInfo.FullName);
                if (UncPathUtil.IsMappedDrive(driveRootPath))
                {
                    return Path.Combine(UncPathUtil.GetUncPath(driveRootPath),
                        fileInfo.FullName.Substring(driveRootPath.Length));
                }
            }
            return null;
        }
    }
}
