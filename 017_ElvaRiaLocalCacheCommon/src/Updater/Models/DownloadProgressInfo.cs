/*
 * Immutable snapshot of download progress in bytes, with a percentage derived once at
 * construction.
 */
namespace ElvaRia.LocalCache.Common.Updater.Models
{
    public class DownloadProgressInfo
    {
        public DownloadProgressInfo(long downloadedSize, long totalSize)
        {
            DownloadedSizeInBytes = downloadedSize;
            TotalFileSizeInBytes = totalSize;
            // Truncates rather than rounds, so 999 of 1000 bytes gives 99; a total of zero or less
            // gives 0 instead of dividing by zero.
            Percentage = totalSize > 0 ? (int)(downloadedSize / (double)totalSize * 100) : 0;
        }
        public long TotalFileSizeInBytes { get; }

        public long DownloadedSizeInBytes { get; }

        public int Percentage { get; }
    }
}
