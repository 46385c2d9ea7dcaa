/*
 * Declares record operations: fetch details, list new records, update by asset id and product
 * type, delete, read location status, acknowledge a download and update a notification queue.
 */
using System.Collections.Generic;

namespace ElvaRia.Library.DownloadService
{
    public interface IRecordManager
    {
        RecordContent GetRecordDetails(RecordContent record);

        IEnumerable<RecordContent> GetNewRecords();

        void UpdateRecord(string assetId, ProductTypes productType);

        bool UpdateNotificationQueue();

        bool DeleteRecord(RecordContent record);

        RecordStatus GetRecordStatus(RecordContent record);

        void AcknowledgeDownloadStatus(RecordContent record);
    }
}
