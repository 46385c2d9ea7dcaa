/*
 * Declares how a record is excluded and how exclusions are listed as strings.
 */
using System.Collections.Generic;

namespace ElvaRia.Library.DownloadService
{
    public interface IExcludedRecordManager
    {
        void ExcludeRecord(RecordContent record);

        IEnumerable<string> GetExclusionRecords();
    }
}
