/*
 * Reports how many bytes the current user can still write on the disk that holds a given path, by
 * calling the Win32 GetDiskFreeSpaceEx function in kernel32.
 */
using System;
using System.Runtime.InteropServices;

namespace ElvaRia.Upload.Accelerate
{
    public static class DiskUtil
    {
        // See http://msdn.microsoft.com/en-us/library/windows/desktop/aa364937(v=vs.85).aspx
        // http://pinvoke.net/default.aspx/kernel32.GetDiskFreeSpaceEx

        [DllImport("kernel32.dll", SetLastError = true, CharSet = CharSet.Auto)]
        [return: MarshalAs(UnmanagedType.Bool)]
        internal static extern bool GetDiskFreeSpaceEx(string drive, out long freeBytesForUser, out long totalBytes, out long freeBytes);

        public static Int64 GetFreeSpace(string path)
        {
            // The path goes to the Win32 call unchanged; that function accepts any directory on
            // the disk, not only a drive root.
            string drive = (path);
            Int64 freeBytesForUser;
            Int64 totalBytes;
            Int64 freeBytes;

            GetDiskFreeSpaceEx(drive, out freeBytesForUser, out totalBytes, out freeBytes);

            // Only the per-user figure is returned, which can be smaller than the disk's total
            // free bytes when quotas apply.
            return freeBytesForUser;
        }
    }
}
