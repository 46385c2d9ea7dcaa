using System;
using System.IO;
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRiaPackageUtil;
using Microsoft.Win32;

namespace ElvaRia.Upload.Accelerate.Extensions
{
    public static class RepositoryFileInfoExtension
    {
        /// <summary>
        /// The chapter id is the number in the file name ("42.mp4" gives 42); 0 when the name is not a number.
        /// </summary>
        public static int GetChapterId(this RepositoryFileInfo fileInfo)
        {
            int result;
            int.TryParse(Path.GetFileNameWithoutExtension(fileInfo.FilePath), out result);
            return result;
        }

        public static FileResolutions GetFileResolution(this RepositoryFileInfo fileInfo)
        {
            return fileInfo.Location.ConvertToResolution();
        }
    }

    public static class LibraryVideoChapterInfoExtension
    {
        /// <summary>
        /// The chapter's file in the library: BINARYDIR\Files\<chapter id><extension>.
        /// </summary>
        public static FileInfo GetFileInfo(this LibraryVideoChapterInfo chapter, string binaryDirPath)
        {
            return new FileInfo(Path.Combine(binaryDirPath, "Files\\", string.Format("{0}{1}", chapter.Id, chapter.Extension)));
        }
    }

    public static class FileResolutionsExtension
    {
        /// <summary>
        /// The location with the same number (MP4_720 gives MP4_720); Content for a resolution that is no location.
        /// </summary>
        public static DataLocations ConvertToDataLocation(this FileResolutions resolution)
        {
            int value = (int)resolution;
            return Enum.IsDefined(typeof(DataLocations), value) ? (DataLocations)value : DataLocations.Content;
        }
    }

    public static class DataLocationsExtension
    {
        /// <summary>
        /// The resolution with the same number (MP4_720 gives MP4_720); None for a location that is no resolution.
        /// </summary>
        public static FileResolutions ConvertToResolution(this DataLocations location)
        {
            int value = (int)location;
            return Enum.IsDefined(typeof(FileResolutions), value) ? (FileResolutions)value : FileResolutions.None;
        }
    }

    public static class RegistryKeyExtension
    {
        /// <summary>
        /// A value of this key as the 32-bit registry view holds it; null when the key or the value is missing.
        /// </summary>
        public static object GetRegKey32(this RegistryKey key, string name)
        {
            return GetValue(key, name, RegistryView.Registry32);
        }

        public static object GetRegKey64(this RegistryKey key, string name)
        {
            return GetValue(key, name, RegistryView.Registry64);
        }

        private static object GetValue(RegistryKey key, string name, RegistryView view)
        {
            // The key's path below its hive, e.g. "HKEY_CURRENT_USER\Software\X" gives "Software\X".
            int separator = key.Name.IndexOf('\\');
            string subKeyPath = separator < 0 ? string.Empty : key.Name.Substring(separator + 1);
            RegistryHive hive = key.Name.StartsWith("HKEY_LOCAL_MACHINE", StringComparison.OrdinalIgnoreCase) ? RegistryHive.LocalMachine : RegistryHive.CurrentUser;
            using (RegistryKey baseKey = RegistryKey.OpenBaseKey(hive, view))
            using (RegistryKey viewKey = baseKey.OpenSubKey(subKeyPath))
            {
                return viewKey == null ? null : viewKey.GetValue(name);
            }
        }
    }
}

namespace ElvaRia.Upload.Accelerate
{
    public static class FileUtil
    {
        /// <summary>
        /// Copies the file's stream into a temporary file of the provider's CvTempFileController (removed
        /// with it) and returns that path.
        /// </summary>
        public static string GetFile(RepositoryFileInfo fileInfo, IServiceProvider provider)
        {
            CvTempFileController tempFileController = provider.GetService<CvTempFileController>();
            string filePath = tempFileController.GetTempFile(Path.GetExtension(fileInfo.FilePath), true);
            using (Stream source = fileInfo.StreamCreator())
            using (FileStream destination = new FileStream(filePath, FileMode.Create, FileAccess.Write))
            {
                source.CopyTo(destination);
            }
            return filePath;
        }

        /// <summary>
        /// Writes size bytes of source (fewer when it ends first) to path; a read waits at most
        /// StreamReadTimeout milliseconds where the stream supports timeouts.
        /// </summary>
        public static void SaveFile(Stream source, long size, string path)
        {
            if (source.CanTimeout)
                source.ReadTimeout = Properties.Settings.Default.StreamReadTimeout;
            byte[] buffer = new byte[81920];
            using (FileStream destination = new FileStream(path, FileMode.Create, FileAccess.Write))
            {
                long remaining = size;
                int read;
                while (remaining > 0 && (read = source.Read(buffer, 0, (int)Math.Min(buffer.Length, remaining))) > 0)
                {
                    destination.Write(buffer, 0, read);
                    remaining -= read;
                }
            }
        }

        public static void DeleteFileSilently(string path)
        {
            try
            {
                if (!string.IsNullOrEmpty(path) && File.Exists(path))
                    File.Delete(path);
            }
            catch (Exception)
            {
            }
        }
    }
}
