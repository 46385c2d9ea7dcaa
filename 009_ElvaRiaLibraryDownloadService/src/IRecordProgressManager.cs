/*
 * Declares starting, ending and checking progress monitoring for a record.
 */
namespace ElvaRia.Library.DownloadService
{
    public interface IRecordProgressManager
    {
        void BeginMonitorProgress(RecordContent record);

        void EndMonitorProgress(RecordContent record);

        bool IsProgressMonitored(RecordContent record);
    }
}
