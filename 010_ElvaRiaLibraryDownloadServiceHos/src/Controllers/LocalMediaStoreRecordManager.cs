/*
 * Builds and tracks records for video assets held by the transaction manager and reports where
 * each asset exists locally. New records come from a lazy scan of transactions that skips
 * incomplete entries and those already pending notification. Each record takes its requester, time
 * and message from the newest transaction detail. Delete and acknowledge requests refresh the
 * record's transactions, queue a notification job and then remove the transaction. The download
 * manager adds and removes asset ids in a locked list, and GetNewRecords reads that list to set
 * IsDownloading. Several interface members are no-ops.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Linq;
using ElvaRia.Library.Api.Client;
using WeApi = ElvaRia.Library.Api.Client;

namespace ElvaRia.Library.DownloadService.Host.Controllers
{
    class LocalMediaStoreRecordManager : IDisposable, IServiceProvider, IRecordManager
    {
        #region IDisposable

        /// <summary>
        /// Set after the first teardown so the container is disposed only once.
        /// </summary>
        private bool disposed;
        private ServiceContainer services;

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The only owned resource is the service container; the list of downloading ids needs no
        /// cleanup.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    this.services.Dispose();
                }
                catch
                {

                }

                this.disposed = true;
            }
        }

        #endregion

        #region IServiceProvider

        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
                return this.services.GetService(serviceType);
            else
                return null;
        }

        #endregion

        RecordContent IRecordManager.GetRecordDetails(RecordContent record)
        {
            return this.GetMediaStoreRecordDetails(record);
        }

        /// <summary>
        /// The iterator body runs only when the caller enumerates, so service lookups and
        /// transaction reads happen at that point.
        /// </summary>
        IEnumerable<RecordContent> IRecordManager.GetNewRecords()
        {
            return this.GetNewMediaStoreRecordContents();
        }

        /// <summary>
        /// Intentionally empty; asset updates are not handled here.
        /// </summary>
        void IRecordManager.UpdateRecord(string assetId, ProductTypes productType)
        {
        }

        /// <summary>
        /// Always reports that nothing was updated.
        /// </summary>
        bool IRecordManager.UpdateNotificationQueue()
        {
            return false;
        }

        /// <summary>
        /// Returns false for a null record or one without Transactions. Otherwise the result is
        /// whatever AddNotificationJob returns, or false if no notification manager is registered
        /// or an exception occurs before the job is queued.
        /// </summary>
        bool IRecordManager.DeleteRecord(RecordContent record)
        {
            bool deleted = false;

            if (record == null)
                return deleted;

            if (record.Transactions == null)
                return deleted;

            try
            {
                ITransactionManager transactionMgr = this.GetService<ITransactionManager>();
                if (transactionMgr != null)
                {
                    // Replaces the caller's transaction list with the manager's current one, so
                    // the delete notification carries the latest details.
                    RecordTransaction txn = transactionMgr.GetTransaction(record.RemoteId);
                    if (txn != null)
                        record.Transactions = txn.Transactions;
                }

                OnlineNotificationManager onlineNotificationMgr = this.GetService<OnlineNotificationManager>();
                if (onlineNotificationMgr != null)
                    deleted = onlineNotificationMgr.AddNotificationJob(record, PushToAction.Delete, true);

                // The transaction is removed whether or not the notification was queued.
                if (transactionMgr != null)
                        transactionMgr.RemoveTransaction(record.RemoteId);
            }
            catch (Exception e)
            {
                this.GetService<IWriter>().Write(e, "Failed to delete a hosted collection Push-To request from remote server.", "{5789C739-E486-4307-9CF6-812800BBD5D0}");
            }

            return deleted;
        }

        /// <summary>
        /// Location is a flag set. For example, an asset present in the media store and also
        /// imported into the library yields WorkingFolder and Library, with the category path and
        /// library record id. An exception leaves whatever was filled before it.
        /// </summary>
        RecordStatus IRecordManager.GetRecordStatus(RecordContent record)
        {
            RecordStatus recordStatus = new RecordStatus { Location = RecordLocation.None, LibraryRecordId = 0 };

            try
            {
                var mediaStoreMgr = this.GetService<ElvaRia.MediaStore.Components.IMediaStoreAssetManager>();
                if (mediaStoreMgr != null && mediaStoreMgr.HasAssetExisted(record.RemoteId))
                {
                    recordStatus.Location = RecordLocation.WorkingFolder;
                    recordStatus.WorkingFolderName = ElvaRia.Components.CommonFolder.MediaStoreFolder.Instance.Name;
                }

                int outLibRecordId;
                // The lookup uses ItemCode, not RemoteId; a blank item code means the asset is
                // reported as not in the library.
                string categoryPath = this.HasAssetImported(record.ItemCode, out outLibRecordId);
                if (!string.IsNullOrWhiteSpace(categoryPath))
                {
                    // The bitwise OR keeps a WorkingFolder bit set above instead of overwriting
                    // it.
                    recordStatus.Location |= RecordLocation.Library;
                    recordStatus.CategoryPath = categoryPath;
                    recordStatus.LibraryRecordId = outLibRecordId;
                }
            }
            catch (Exception e)
            {
                this.GetService<IWriter>().Write(e, "Failed to get record download status.", "{AB58FFEC-20DA-44B9-8800-856451AA52F6}");
            }

            return recordStatus;
        }

        /// <summary>
        /// Enriches the record, refreshes its transactions and queues an Import notification. The
        /// finally block removes the transaction by the caller's RemoteId even when enrichment or
        /// queuing throws.
        /// </summary>
        void IRecordManager.AcknowledgeDownloadStatus(RecordContent record)
        {
            if (record == null)
                return;

            try
            {
                // May return the caller's own record unchanged when asset details or the
                // transaction are missing; the notification then uses it as is.
                RecordContent customRecord = this.GetMediaStoreRecordDetails(record);

                ITransactionManager transactionMgr = this.GetService<ITransactionManager>();
                if (transactionMgr != null)
                {
                    RecordTransaction txn = transactionMgr.GetTransaction(customRecord.RemoteId);
                    if (txn != null)
                        customRecord.Transactions = txn.Transactions;
                }

                OnlineNotificationManager onlineNotificationManager = this.GetService<OnlineNotificationManager>();
                if (onlineNotificationManager != null)
                    onlineNotificationManager.AddNotificationJob(customRecord, PushToAction.Import, true);
            }
            catch (Exception e)
            {
                this.GetService<IWriter>().Write(e, "Failed to acknowledge download complete status.", "{D94B0082-E70D-4C8F-B7E6-C471BDDAE425}");
            }
            finally
            {
                ITransactionManager transactionMgr = this.GetService<ITransactionManager>();
                if (transactionMgr != null)
                    transactionMgr.RemoveTransaction(record.RemoteId);
            }
        }

        public string BinaryDirPath { get; set; }

        #region Constructor and destructor

        public LocalMediaStoreRecordManager(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            this._contentDownloadingList = new List<string>();
        }

        ~LocalMediaStoreRecordManager()
        {
            this.Dispose(false);
        }

        #endregion

        #region Private fields

        /// <summary>
        /// Asset ids currently queued for download. Duplicates are allowed, and access is locked on
        /// the list itself.
        /// </summary>
        private List<string> _contentDownloadingList;

        #endregion

        #region Public methods

        /// <summary>
        /// No duplicate check: each call appends one entry.
        /// </summary>
        public void AddDownloadingItem(string assetId)
        {
            lock (this._contentDownloadingList)
                this._contentDownloadingList.Add(assetId);
        }

        /// <summary>
        /// RemoveAll drops every copy, so a single delete clears ids that were added more than
        /// once.
        /// </summary>
        public void DeleteDownloadingItem(string assetId)
        {
            lock (this._contentDownloadingList)
                this._contentDownloadingList.RemoveAll(item => item == assetId);
        }

        #endregion

        #region Private methods

        private bool IsItemDownloading(string assetId)
        {
            bool isDownloading = false;

            lock (this._contentDownloadingList)
                isDownloading = this._contentDownloadingList.Contains(assetId);

            return isDownloading;
        }

        /// <summary>
        /// Returns the input unchanged for a null record, a blank RemoteId, or missing asset
        /// details or transaction, logging the last two cases. Otherwise it builds a new record
        /// with the title and description taken from the asset and sanitized, a resolved cover
        /// image, and its transactions.
        /// </summary>
        private RecordContent GetMediaStoreRecordDetails(RecordContent record)
        {
            if (record == null)
                return record;

            if (string.IsNullOrWhiteSpace(record.RemoteId))
                return record;

            var debugWriter = this.GetService<IWriter>();
            var transactionMgr = this.GetService<ITransactionManager>();

            WeApi.Models.MasterVideoAsset resourceDetails = transactionMgr.GetAssetDetails<WeApi.Models.MasterVideoAsset>(record.RemoteId);
            if (resourceDetails == null)
            {
                debugWriter.Write(null, string.Format("Failed to retrieve hosted collection content details. Asset Id: {0}", record.RemoteId), "{20F506B7-C60C-4DCC-B6B2-E20CDB794E7E}");
                return record;
            }

            RecordTransaction txn = transactionMgr.GetTransaction(record.RemoteId);
            if (txn == null)
            {
                debugWriter.Write(null, string.Format("Failed to retrieve hosted collection content transaction record. Asset Id: {0}", record.RemoteId), "{AAD0D535-B25D-4226-B722-12B9C21EC1DD}");
                return record;
            }

            string desc = ElvaRia.Upload.Components.CvSanitizer.RemoveAsciiControlCharacters(resourceDetails.Description);
            string title = ElvaRia.Upload.Components.CvSanitizer.RemoveAsciiControlCharacters(resourceDetails.Name);

            // Keeps an existing cover URI. Otherwise it asks the thumbnail client by tracking
            // code; an empty answer or any failure leaves the cover null.
            Uri cvThumb = null;
            if (record.CoverImageUri == null)
            {
                try
                {
                    var thumbApi = this.GetService<ElvaRia.Library.Api.Client.IThumbApiClient>();
                    if (thumbApi != null)
                    {
                        string cvThumbUriString = thumbApi.GetUrlByTrackingCode(record.TrackingCode);
                        cvThumb = string.IsNullOrWhiteSpace(cvThumbUriString) ? null : new Uri(cvThumbUriString);
                    }
                }
                catch { }
            }
            else
                cvThumb = record.CoverImageUri;

            List<TransactionDetails> txnDetailList = record.Transactions;
            string message = record.Message;
            // When the caller's record has no transactions, the transaction manager's list is
            // used, and the message comes from the newest detail. For example, with details at
            // 10:00 and 11:00, the 11:00 message is used.
            if (record.Transactions == null && txn != null)
            {
                txnDetailList = txn.Transactions;
                message = txn.Transactions.OrderByDescending(detail => detail.TransactionTime).FirstOrDefault().Message;
            }

            return new RecordContent
                       {
                           CategoryName = record.CategoryName,
                           CoverImageUri = cvThumb,
                           Description = desc,
                           Exists = record.Exists,
                           ItemCode = record.ItemCode,
                           LocalId = record.LocalId,
                           RemoteId = record.RemoteId,
                           Title = title,
                           WorkingId = record.WorkingId,
                           Requester = record.Requester,
                           RequestTime = record.RequestTime,
                           ProductType = (int)ProductTypes.Video,
                           OnlineVideoUri = record.OnlineVideoUri,
                           SeriesName = record.SeriesName,
                           TrackingCode = record.TrackingCode,
                           Transactions = txnDetailList,
                           Message = message
                       };
        }

        /// <summary>
        /// Skips null transactions, those without an asset id or tracking code, and those whose
        /// asset is already pending notification. A failed video-link lookup leaves OnlineVideoUri
        /// null rather than skipping the record.
        /// </summary>
        private IEnumerable<RecordContent> GetNewMediaStoreRecordContents()
        {
            var transactionMgr = this.GetService<ITransactionManager>();
            OnlineNotificationManager onlineNotificationMgr = this.GetService<OnlineNotificationManager>();
            
            foreach (var transaction in transactionMgr.GetTransactions())
            {
                if (transaction == null || string.IsNullOrWhiteSpace(transaction.AssetId) || string.IsNullOrWhiteSpace(transaction.TrackingCode))
                    continue;

                Uri onlineVideoUri = null;
                try
                {
                    onlineVideoUri = VideoLinkUtil.GetVideoLink(transaction.TrackingCode, HostServiceProvider.CountryCode);
                }
                catch { }

                bool isPendingForNotification = false;
                if (onlineNotificationMgr != null)
                    isPendingForNotification = onlineNotificationMgr.IsContentPendingForNotification((int)ProductTypes.Video, transaction.AssetId);

                if (isPendingForNotification)
                    continue;

                // Newest detail first; Requester, RequestTime and Message all come from it.
                // IsDownloading reflects the ids the download manager has registered at the moment
                // of enumeration.
                var sortedTxns = transaction.Transactions.OrderByDescending(detail => detail.TransactionTime);
                yield return new RecordContent
                                 {
                                     CategoryName = transaction.SubjectName,
                                     CoverImageUri = transaction.AssetCoverImageUrl,
                                     Exists = false,
                                     ItemCode = transaction.AssetItemCode,
                                     LocalId = 0,
                                     RemoteId = transaction.AssetId,
                                     Title = transaction.AssetTitle,
                                     Requester = sortedTxns.FirstOrDefault().TransactionRequester,
                                     RequestTime = sortedTxns.FirstOrDefault().TransactionTime,
                                     Message = sortedTxns.FirstOrDefault().Message,
                                     ProductType = (int)ProductTypes.Video,
                                     OnlineVideoUri = onlineVideoUri,
                                     TrackingCode = transaction.TrackingCode,
                                     Transactions = transaction.Transactions,
                                     IsDownloading = this.IsItemDownloading(transaction.AssetId)
                                 };
            }
        }

        /// <summary>
        /// Returns the library category path, with the record id as an out value, when the item
        /// code maps to a positive local id. Otherwise it returns null with the id at 0, and that
        /// includes lookup failures, which are logged.
        /// </summary>
        private string HasAssetImported(string itemCode, out int libraryRecordId)
        {
            string categoryPath = null;
            libraryRecordId = 0;

            try
            {
                if (string.IsNullOrWhiteSpace(itemCode))
                    return null;

                var libDataSrc = this.GetService<ElvaRia.Data.Local.DirectLibraryDataSource>();
                int localId = libDataSrc.GetRecordId(itemCode);
                // Ids of zero or below are treated as not present in the library.
                if (localId > 0)
                {
                    categoryPath = LibraryContentUtil.GetCategoryPath(libDataSrc, localId);
                    libraryRecordId = localId;
                }
            }
            catch (Exception e)
            {
                var debugWriter = this.GetService<IWriter>();
                if (debugWriter != null)
                    debugWriter.Write(e, null, "{72C9E168-B74C-46DE-B531-4938634D7287}");
            }

            return categoryPath;
        }

        #endregion
    }
}
