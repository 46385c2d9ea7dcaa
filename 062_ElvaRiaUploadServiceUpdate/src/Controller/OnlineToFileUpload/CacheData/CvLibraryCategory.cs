/*
 * Category cache entry: numeric ID, its MetaValue text and a SyncTime number.
 */
namespace ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload.CacheData
{
    internal class CvLibraryCategory
    {
        public int ID { get; set; }
        public string MetaValue { get; set; }
        public long SyncTime { get; set; }
    }
}
