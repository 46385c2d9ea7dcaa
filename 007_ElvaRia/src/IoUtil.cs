using System;
using System.IO;

namespace ElvaRia
{
    /// <summary>
    /// File helpers of the client classes: a storage folder per type (SyncSocket's temporary
    /// replies, StringList's files) and a delete that never throws.
    /// </summary>
    internal static class IoUtil
    {
        /// <summary>
        /// CommonApplicationData\ElvaRia\&lt;full type name&gt;, created if missing; the user's
        /// temporary folder takes its place when that folder cannot be created.
        /// </summary>
        public static string GetTypeStorageDirPath(Type type)
        {
            string subDirName = Path.Combine("ElvaRia", type.FullName);
            string dirPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), subDirName);
            try
            {
                Directory.CreateDirectory(dirPath);
            }
            catch (Exception)
            {
                dirPath = Path.Combine(Path.GetTempPath(), subDirName);
                Directory.CreateDirectory(dirPath);
            }
            return dirPath;
        }

        public static void DeleteFile(string filePath)
        {
            try
            {
                if (File.Exists(filePath))
                    File.Delete(filePath);
            }
            catch (Exception)
            {
            }
        }
    }
}
