using System;
using System.IO;
using System.Linq;
using System.ServiceModel;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.DownloadService.Host
{
    /// <summary>
    /// The Push-To service at net.tcp://&lt;server&gt;:&lt;port&gt;/DownloadService/General: each
    /// call goes to the general record, download or exclusion manager of its provider.
    /// </summary>
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single)]
    public class GeneralDownloadService : IDownloadService
    {
        private readonly IServiceProvider _provider;

        public GeneralDownloadService(IServiceProvider provider)
        {
            _provider = provider;
        }

        public RecordContent GetRecordDetails(RecordContent record)
        {
            return _provider.GetService<IRecordManager>().GetRecordDetails(record);
        }

        public RecordContent[] GetNewRecords()
        {
            return _provider.GetService<IRecordManager>().GetNewRecords().ToArray();
        }

        public void DownloadRecord(RecordContent record)
        {
            _provider.GetService<IDownloadManager>().QueueItem(record);
        }

        public bool CancelRecordDownload(RecordContent record)
        {
            return _provider.GetService<IDownloadManager>().CancelItem(record);
        }

        public void ExcludeRecord(RecordContent record)
        {
            _provider.GetService<IExcludedRecordManager>().ExcludeRecord(record);
        }

        public ProcessProgress GetRecordProgress(RecordContent record)
        {
            return _provider.GetService<IDownloadManager>().GetItemProgress(record);
        }

        public Stream GetRemoteResource(Uri resourceUri)
        {
            return _provider.GetService<IDownloadManager>().GetRemoteResource(resourceUri);
        }

        public void UpdateRecord(string assetId, ProductTypes productType)
        {
            _provider.GetService<IRecordManager>().UpdateRecord(assetId, productType);
        }

        public bool UpdateTransactionQueue()
        {
            return _provider.GetService<IRecordManager>().UpdateNotificationQueue();
        }

        public bool DeleteRecord(RecordContent record)
        {
            return _provider.GetService<IRecordManager>().DeleteRecord(record);
        }

        public RecordStatus GetRecordStatus(RecordContent record)
        {
            return _provider.GetService<IRecordManager>().GetRecordStatus(record);
        }

        public void AcknowledgeRecordDownloadStatus(RecordContent record)
        {
            _provider.GetService<IRecordManager>().AcknowledgeDownloadStatus(record);
        }
    }
}
