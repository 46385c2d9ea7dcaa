/*
 * Backed by a byte, with values running implicitly from IN_PROGRESS = 0 to CANCELLED = 4.
 */
namespace ElvaRia.LocalCache.Sockets.Models.Download
{
    public enum DownloadStatus : byte
    {
        IN_PROGRESS, COMPLETED, ERROR, EXPIRED, CANCELLED
    }
}
