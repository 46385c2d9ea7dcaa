/*
 * Plain data holder for one cached chapter: its checksum, cache file path, resolution as a
 * DataLocations value, and whether it may be deleted.
 */
using ElvaRia.Upload.Components.Controller.Database;

namespace ElvaRia.LocalCache.Manager.Controllers
{
    #region class LocalCacheVideo
    internal class LocalCacheVideo
    {
        #region constructors

        public LocalCacheVideo() { }

        #endregion



        #region properties

        public string ChapterChecksum { get; set; }

        public string ChapterCacheFilePath { get; set; }

        public DataLocations ChapterResolution { get; set; }

        public bool CanDelete { get; set; }

        #endregion

    }
    #endregion
}
