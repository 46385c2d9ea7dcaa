using System.IO;

namespace ElvaRia.LocalCache.Caching.Utils
{
    public static class Helpers
    {
        private const int ErrorHandleDiskFull = 0x27;
        private const int ErrorDiskFull = 0x70;

        /// <summary>
        /// Windows reports a full disk as ERROR_DISK_FULL or ERROR_HANDLE_DISK_FULL in the HRESULT;
        /// Mono maps ENOSPC to ERROR_HANDLE_DISK_FULL ("Disk full").
        /// </summary>
        public static bool IsDiskFull(IOException exception)
        {
            var code = exception.HResult & 0xFFFF;
            return code == ErrorHandleDiskFull || code == ErrorDiskFull ||
                   (exception.Message != null && exception.Message.StartsWith("Disk full"));
        }
    }
}
