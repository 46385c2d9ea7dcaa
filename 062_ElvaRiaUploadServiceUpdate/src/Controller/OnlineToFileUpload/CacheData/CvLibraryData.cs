/*
 * Sync entry keyed by a Checksum string, with a SyncDate number.
 */
namespace ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload.CacheData
{
    internal class CvLibraryData
    {
        public string Checksum { get; set; }
        public long SyncDate { get; set; }
    }
}
