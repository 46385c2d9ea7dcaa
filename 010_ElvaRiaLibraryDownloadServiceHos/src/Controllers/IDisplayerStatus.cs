using ElvaRia.Components.CommonFolder;

namespace ElvaRia.Library.DownloadService.Host.Controllers
{
    /// <summary>
    /// IDisplayer.Status values of the download controllers: Closing is the share copy's Canceled
    /// flag, so a closing download also stops a share copy it displays.
    /// </summary>
    internal static class IDisplayerStatus
    {
        public const int Closing = DisplayStatus.Canceled;
    }
}
