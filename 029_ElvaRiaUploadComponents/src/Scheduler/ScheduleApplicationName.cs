/*
 * Scheduled application names; the last aliases the first, value zero.
 */
namespace ElvaRia.Upload.Components.Scheduler {
    public enum ScheduleApplicationName {
        LocalCacheDownloadManager,
        PushToDownloadManager,
        ElvaRiaLC_DownloadManager = LocalCacheDownloadManager
    }
}
