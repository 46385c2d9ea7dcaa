using System.Linq;
using ElvaRia.Data.Local;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRiaPackageUtil;

namespace ElvaRia.Library.DownloadService.Host
{
    /// <summary>
    /// Where library records sit, from the library tables loaded in the data source.
    /// </summary>
    public static class LibraryContentUtil
    {
        /// <summary>
        /// The category path ("Parent->Child") of the library record; null when the record is not
        /// in the loaded library.
        /// </summary>
        public static string GetCategoryPath(DirectLibraryDataSource dataSource, int recordId)
        {
            var record = dataSource.RawData.CV_Videos.FirstOrDefault(r => r.ID == recordId);
            if (record == null)
                return null;
            return CategorySyncManager.GetCategoryPath(dataSource.GetCategoryInfo<CvCategory>(record.CategoryID));
        }
    }
}
