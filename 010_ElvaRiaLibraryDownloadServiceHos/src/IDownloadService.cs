using System;
using System.IO;
using System.ServiceModel;

namespace ElvaRia.Library.DownloadService.Host
{
    /// <summary>
    /// Server side of the Push-To service that 052's General.IDownloadService calls (same contract
    /// name and namespace, so the actions match).
    /// </summary>
    [ServiceContract]
    public interface IDownloadService
    {
        [OperationContract]
        RecordContent GetRecordDetails(RecordContent record);

        [OperationContract]
        RecordContent[] GetNewRecords();

        [OperationContract]
        void DownloadRecord(RecordContent record);

        [OperationContract]
        bool CancelRecordDownload(RecordContent record);

        [OperationContract]
        void ExcludeRecord(RecordContent record);

        [OperationContract]
        ProcessProgress GetRecordProgress(RecordContent record);

        [OperationContract]
        Stream GetRemoteResource(Uri resourceUri);

        [OperationContract]
        void UpdateRecord(string assetId, ProductTypes productType);

        [OperationContract]
        bool UpdateTransactionQueue();

        [OperationContract]
        bool DeleteRecord(RecordContent record);

        [OperationContract]
        RecordStatus GetRecordStatus(RecordContent record);

        [OperationContract]
        void AcknowledgeRecordDownloadStatus(RecordContent record);
    }
}
