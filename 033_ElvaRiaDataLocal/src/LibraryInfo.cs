/*
 * Process-wide library paths and server flag, filled once from CvNetEx by the static constructor
 * before any member is first used; the public setters let callers replace them afterwards.
 */
using ElvaRiaPackageUtil;

namespace ElvaRia.Data.Local
{
    public class LibraryInfo
    {
        public static bool IsLibraryServer
        {
            get; set;
        }
        public static string DatabaseFilePath
        {
            get; set;
        }
        public static string BinaryDirPath
        {
            get; set;
        }

        public static string LocalCacheDirPath
        {
            get; set;
        }
        
        static LibraryInfo()
        {
            using (CvNetEx netEx = new CvNetEx())
            {
                IsLibraryServer = netEx.IsLocalLibraryServer();
                DatabaseFilePath = netEx.GetLibraryServerDatabasePath();
                BinaryDirPath = netEx.GetLibraryServerDataPath();
                LocalCacheDirPath = netEx.GetLibraryServerLocalCachePath();
                // A blank cache path falls back to BinaryDirPath, so after construction
                // LocalCacheDirPath is blank only when BinaryDirPath is.
                if(string.IsNullOrWhiteSpace(LocalCacheDirPath))
                {
                    LocalCacheDirPath = BinaryDirPath;
                }
            }
        }
    }
}
