/*
 * Tracks Exchange download records for a host service. It turns saved transactions into new-record
 * entries, fills in a record's details and caches its asset info, reports whether a record sits in
 * the working folder and/or a library category, and queues download-success or delete
 * notifications before dropping the saved transaction. The transaction, exchange-content and
 * notification managers, the writer and the thumbnail client are fetched through GetService. Three
 * collections are shared across calls: an asset-info cache keyed by tracking code, a set of
 * imported asset ids, and a list of tracking codes being downloaded. Each is guarded by locking on
 * the collection itself.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Globalization;
using System.Linq;
using ElvaRia.Components.CommonFolder;
using ElvaRia.Data.Local;
using ElvaRia.Exchange.Components;
using ElvaRia.Library.Api.Client;
using ElvaRia.Library.Api.Client.Models;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.DownloadService.Host.Controllers
{
    /// <summary>
    /// Acts as both a service provider and the record manager, so the record logic and its
    /// dependencies are reached through one object.
    /// </summary>
    internal class LocalExchangeRecordManager : IDisposable, IServiceProvider, IRecordManager
    {
        /// <summary>
        /// Set once the service container has been disposed, so later Dispose calls do nothing.
        /// </summary>
        private bool disposed;

        /// <summary>
        /// Child container chained to the parent provider, so a service not registered here is
        /// looked up in the parent.
        /// </summary>
        private ServiceContainer services;
        /// <summary>
        /// Asset info keyed by tracking code, filled by GetExchangeRecordDetails,
        /// GetNewExchangeContent and HasAssetImported. Entries are added or replaced here but never
        /// removed.
        /// </summary>
        private Dictionary<string, ExchangeAsset> _exchangeAssetList;
        /// <summary>
        /// Remote asset ids reported through UpdateRecord. HasAssetImported consumes an id once,
        /// and that forces it to reload the cached asset info.
        /// </summary>
        private HashSet<string> _importedAssetIds;
        /// <summary>
        /// Tracking codes currently downloading. Duplicates are allowed because Add does not check,
        /// and DeleteDownloadingItem removes every copy.
        /// </summary>
        private List<string> _contentsBeingDownloaded;

        public string BinaryDirPath { get; set; }

        #region Constructors

        public LocalExchangeRecordManager(IServiceProvider parentProvider)
        {
            // The container takes the parent provider, so registrations on the parent stay visible
            // through this object.
            services = new ServiceContainer(parentProvider);
            _exchangeAssetList = new Dictionary<string, ExchangeAsset>();
            _importedAssetIds = new HashSet<string>();
            _contentsBeingDownloaded = new List<string>();
        }

        ~LocalExchangeRecordManager()
        {
            // Finalizer path, which reaches the same guarded disposal as an explicit Dispose.
            Dispose(false);
        }

        #endregion Constructors

        #region IDisposable Members

        public void Dispose()
        {
            // Suppressing finalization after disposal keeps the finalizer from running the
            // disposal a second time.
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion IDisposable Members

        /// <summary>
        /// Disposes the service container at most once, guarded by the disposed flag. Any exception
        /// from the container is swallowed and the object is still marked disposed.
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
                    // Just ignore the error, as the object may be already disposed 
                    // with its internal service providers.
                }
                // Note disposing has been done.
                disposed = true;
            }
        }

        #region IServiceProvider Members

        object IServiceProvider.GetService(Type serviceType)
        {
            // Falls back to null when there is no container instead of throwing.
            if (services != null)
            {
                return services.GetService(serviceType);
            }

            return null;
        }

        #endregion

        #region IRecordManager Members

        RecordContent IRecordManager.GetRecordDetails(RecordContent record)
        {
            // Delegates to the detail builder, which returns the input record unchanged when it
            // cannot resolve the asset.
            return GetExchangeRecordDetails(record);
        }

        IEnumerable<RecordContent> IRecordManager.GetNewRecords()
        {
            return GetNewExchangeContent();
        }

        /// <summary>
        /// The product type is ignored. Only the asset id is remembered, and because the set is a
        /// HashSet a repeated id is stored once.
        /// </summary>
        void IRecordManager.UpdateRecord(string assetId, ProductTypes productType)
        {
            lock (this._importedAssetIds)
            {
                this._importedAssetIds.Add(assetId);
            }
        }

        bool IRecordManager.UpdateNotificationQueue()
        {
            // Always reports that no notification queue update took place.
            return false;
        }

        bool IRecordManager.DeleteRecord(RecordContent record)
        {
            // Interface deletes always ask for the notification email.
            return DeleteRecord(record, true);
        }

        RecordStatus IRecordManager.GetRecordStatus(RecordContent record)
        {
            // The default status means "nowhere" with no library id. This is what callers get back
            // when nothing matches or a lookup throws.
            var rstatus = new RecordStatus
                              {
                                  Location = RecordLocation.None,
                                  LibraryRecordId = 0
                              };

            try
            {
                var exchangeManager = this.GetService<IExchangeContentManager>();
                // An asset known to the exchange manager places the record in the working folder.
                if (exchangeManager != null && exchangeManager.AssetExists(record.RemoteId))
                {
                    rstatus.Location = RecordLocation.WorkingFolder;
                    rstatus.WorkingFolderName = ExchangeFolder.Instance.Name;
                }

                // Check the imported custom category path if exists.
                int libraryRecordId;
                // A non-blank path means the asset was imported. This call also consumes any
                // pending imported-id mark for the record.
                var categoryPath = this.HasAssetImported(record, out libraryRecordId);

                if (!string.IsNullOrWhiteSpace(categoryPath))
                {
                    // Location is combined as flags: an asset present in Exchange and also
                    // imported ends up as WorkingFolder | Library.
                    rstatus.Location |= RecordLocation.Library;
                    rstatus.CategoryPath = categoryPath;
                    rstatus.LibraryRecordId = libraryRecordId;
                }
            }
            catch (Exception ex)
            {
                // Failures are logged and whatever status had been filled in so far is still
                // returned.
                this.GetService<IWriter>().Write(ex, "Failed to get record download status.",
                                                 "{D7E5A402-760C-4795-8279-ED49C294F380}");
            }

            return rstatus;
        }

        /// <summary>
        /// Queues a DownloadSucceed notification with email for the record. Whatever happens, it
        /// then removes the record's saved transaction by tracking code.
        /// </summary>
        void IRecordManager.AcknowledgeDownloadStatus(RecordContent record)
        {
            if (record == null)
            {
                return;
            }

            try
            {
                // When the asset cannot be resolved, this returns the original record, and that
                // record is what gets notified.
                var details = this.GetExchangeRecordDetails(record);

                var transactionManager = this.GetService<ITransactionManager>();
                if (transactionManager != null)
                {
                    var savedRecord = transactionManager.GetTransactionByTrackingCode(details.TrackingCode);
                    if (savedRecord != null)
                    {
                        // Uses the saved transaction history so the notification carries the
                        // stored transactions rather than the caller's copy.
                        details.Transactions = savedRecord.Transactions;
                    }
                }

                var notificationManager = this.GetService<OnlineNotificationManager>();
                if (notificationManager != null)
                {
                    notificationManager.AddNotificationJob(details, PushToAction.DownloadSucceed, true);
                }
            }
            catch (Exception ex)
            {
                this.GetService<IWriter>().Write(
                    ex, "Failed to acknowledge download complete status.",
                    "{627A1B5C-26DA-4D23-9E8E-DBA76A5F5700}");
            }
            finally
            {
                // Runs in finally, so the saved transaction is removed even if the details lookup
                // or notification step threw.
                var transactionManager = this.GetService<ITransactionManager>();
                if (transactionManager != null)
                {
                    transactionManager.RemoveTransactionByTrackingCode(record.TrackingCode);
                }
            }
        }

        #endregion

        #region Public Methods

        public void AddDownloadingItem(string trackingCode)
        {
            lock (this._contentsBeingDownloaded)
            {
                // Marks the tracking code as downloading. GetNewExchangeContent reports it through
                // IsDownloading.
                this._contentsBeingDownloaded.Add(trackingCode);
            }
        }

        public void DeleteDownloadingItem(string trackingCode)
        {
            lock (this._contentsBeingDownloaded)
            {
                // Removes every occurrence, so two Add calls are undone by a single delete.
                this._contentsBeingDownloaded.RemoveAll(item => item == trackingCode);
            }
        }

        #endregion

        #region Private Methods

        private bool IsItemDownloading(string trackingCode)
        {
            var res = false;
            // Reads under the same lock the add and delete paths use.
            lock (this._contentsBeingDownloaded)
            {
                res = this._contentsBeingDownloaded.Contains(trackingCode);
            }

            return res;
        }

        /// <summary>
        /// True only when the version parses, using invariant culture, to exactly 1.1. For example
        /// "1.1" and "1.10" give true, while "1.2", "abc" or null give false.
        /// </summary>
        private static bool IsLegacyVersion(string version)
        {
            double value;
            return double.TryParse(version, NumberStyles.Float, CultureInfo.InvariantCulture, out value) &&
                   value == 1.1;
        }

        /// <summary>
        /// Returns a fresh RecordContent marked as existing, with a sanitized title and description
        /// and the resolved cover image and transactions. It returns the input unchanged when the
        /// record is null, RemoteId is not a ulong, or no master asset or transaction record is
        /// found. On the first call for a tracking code, it also makes sure matching asset info is
        /// saved with the exchange manager and cached.
        /// </summary>
        private RecordContent GetExchangeRecordDetails(RecordContent record)
        {
            RecordContent content = null;
            var assetId = 0ul;

            if (record == null)
            {
                return record;
            }

            // RemoteId must parse as an unsigned number. For example "12345" becomes asset id
            // 12345, which is stored as ExchangeAsset.Id, while "abc" ends the lookup.
            if (string.IsNullOrWhiteSpace(record.RemoteId) || !ulong.TryParse(record.RemoteId, out assetId))
            {
                return record;
            }

            var writer = this.GetService<IWriter>();
            var transactionManager = this.GetService<ITransactionManager>();
            var masterAsset = transactionManager.GetAssetDetailsByTrackingCode<MasterVideoAsset>(record.TrackingCode);
            if (masterAsset == null)
            {
                // A missing master asset is logged without an exception object and the record is
                // returned as is.
                writer.Write(null,
                             string.Format("Failed to retrieve Exchange asset details. Asset Id: {0}", record.RemoteId),
                             "{B448B397-81DE-4322-A28F-D1B2D887F50C}");
                return record;
            }

            var transactionRecord = transactionManager.GetTransactionByTrackingCode(record.TrackingCode);
            if (transactionRecord == null)
            {
                writer.Write(null, string.Format("Failed to retrieve Exchange asset transaction record. Asset Id: {0}",
                                                 record.RemoteId), "{80349F08-34F1-4017-9D56-DC999198C80F}");
                return record;
            }

            // A missing broadcast date becomes DateTime.MinValue in the saved asset info.
            var broadcastTime = !masterAsset.DateBroadcast.HasValue
                                    ? DateTime.MinValue
                                    : Convert.ToDateTime(masterAsset.DateBroadcast);
            var channelName = masterAsset.Channel == null ? null : masterAsset.Channel.Name;
            var regionName = masterAsset.CountryCode;
            var description = CvSanitizer.RemoveAsciiControlCharacters(masterAsset.Description);
            var title = CvSanitizer.RemoveAsciiControlCharacters(masterAsset.Name);
            Uri thumbUri = null;
            // A cover image already on the record is kept. Otherwise the thumbnail service is
            // asked, and any failure, including a malformed URL, leaves the cover null.
            if (record.CoverImageUri == null)
            {
                try
                {
                    var thumbClient = this.GetService<IThumbApiClient>();
                    if (thumbClient != null)
                    {
                        var thumbUrl = thumbClient.GetUrlByTrackingCode(record.TrackingCode);
                        thumbUri = string.IsNullOrWhiteSpace(thumbUrl) ? null : new Uri(thumbUrl);
                    }
                }
                catch
                {
                    // Just discard the exception and continue.
                }
            }
            else
            {
                thumbUri = record.CoverImageUri;
            }

            var transactions = record.Transactions;
            var message = record.Message;
            // When the record has no transactions, both the transactions and the message come from
            // the saved record. The message is taken from the entry with the latest
            // TransactionTime.
            if (record.Transactions == null)
            {
                transactions = transactionRecord.Transactions;
                message =
                    transactionRecord.Transactions.OrderByDescending(detail => detail.TransactionTime).FirstOrDefault()
                                     .Message;
            }

            content = new RecordContent
                          {
                              CategoryName = record.CategoryName,
                              Description = description,
                              Exists = true,
                              ItemCode = record.ItemCode,
                              LocalId = record.LocalId,
                              RemoteId = record.RemoteId,
                              Title = title,
                              Requester = record.Requester,
                              WorkingId = record.WorkingId,
                              RequestTime = record.RequestTime,
                              ProductType = (int)ProductTypes.MasterVideo,
                              OnlineVideoUri = record.OnlineVideoUri,
                              CoverImageUri = thumbUri,
                              Transactions = transactions,
                              TrackingCode = record.TrackingCode,
                              SeriesName = record.SeriesName,
                              Message = message
                          };

            // Asset info is resolved and cached once per tracking code. Doing this under the lock
            // keeps two callers from saving or adding the same key twice.
            lock (this._exchangeAssetList)
            {
                if (!this._exchangeAssetList.ContainsKey(record.TrackingCode))
                {
                    var exchangeManager = this.GetService<IExchangeContentManager>();
                    var assetInfo = exchangeManager.GetAssetInfo(record.RemoteId);
                    // Master assets use version 1.2 info. It is created when missing; when the
                    // stored info is 1.1, that info is moved to the legacy folder and replaced.
                    // Existing non-legacy info is reused as is.
                    if (masterAsset.IsMaster)
                    {
                        if (assetInfo == null)
                        {
                            assetInfo = new ExchangeAsset
                            {
                                BroadcastTime = broadcastTime,
                                CategoryName = record.CategoryName,
                                ChannelName = channelName,
                                Description = description,
                                Id = assetId,
                                RegionName = regionName,
                                Title = title,
                                Version = "1.2"
                            };
                            exchangeManager.SaveAssetInfo(assetInfo);
                        }
                        else if (assetInfo != null && !string.IsNullOrWhiteSpace(assetInfo.Version) &&
                                 IsLegacyVersion(assetInfo.Version))
                        {
                            // The asset info which was previously added is an out-dated one,
                            // To fix this, move the old info to legacy asset folder and re-add a new info.
                            exchangeManager.MoveToLegacyAssetFolder(record.RemoteId);
                            assetInfo = new ExchangeAsset
                            {
                                BroadcastTime = broadcastTime,
                                CategoryName = record.CategoryName,
                                ChannelName = channelName,
                                Description = description,
                                Id = assetId,
                                RegionName = regionName,
                                Title = title,
                                Version = "1.2"
                            };
                            exchangeManager.SaveAssetInfo(assetInfo);
                        }
                    }
                    else
                    {
                        // Non-master assets use version 1.1 info. Current info that is already 1.1
                        // is moved to the legacy folder and still used. Otherwise the legacy store
                        // is read, and a new 1.1 entry is saved only if nothing is found there.
                        if (assetInfo != null && !string.IsNullOrWhiteSpace(assetInfo.Version) &&
                            IsLegacyVersion(assetInfo.Version))
                        {
                            exchangeManager.MoveToLegacyAssetFolder(record.RemoteId);
                        }
                        else
                        {
                            assetInfo = exchangeManager.GetLegacyAssetInfo(record.RemoteId);
                        }

                        if (assetInfo == null)
                        {
                            assetInfo = new ExchangeAsset
                            {
                                BroadcastTime = broadcastTime,
                                CategoryName = record.CategoryName,
                                ChannelName = channelName,
                                Description = description,
                                Id = assetId,
                                RegionName = regionName,
                                Title = title,
                                Version = "1.1"
                            };
                            exchangeManager.SaveAssetInfo(assetInfo);
                        }
                    }

                    // At this point assetInfo has been set on every branch, so the cache gets a
                    // value for this tracking code.
                    this._exchangeAssetList.Add(record.TrackingCode, assetInfo);
                }
            }

            return content;
        }

        /// <summary>
        /// A lazy iterator: services are fetched on the first MoveNext, and each new enumeration
        /// re-reads the transaction list. It yields one not-yet-existing record per usable
        /// transaction, skipping transactions whose asset is already pending for notification.
        /// </summary>
        private IEnumerable<RecordContent> GetNewExchangeContent()
        {
            var transactionManager = this.GetService<ITransactionManager>();
            var exchangeManager = this.GetService<IExchangeContentManager>();
            var notificationManager = this.GetService<OnlineNotificationManager>();
            foreach (var transaction in transactionManager.GetTransactions())
            {
                // Transactions without an asset id or tracking code cannot be keyed or looked up,
                // so they are skipped.
                if (transaction == null || string.IsNullOrWhiteSpace(transaction.AssetId) ||
                    string.IsNullOrWhiteSpace(transaction.TrackingCode))
                {
                    continue;
                }

                // Construct an Uri to the video.
                Uri videoUri = null;
                try
                {
                    // A failed link lookup leaves the video URI null rather than dropping the
                    // record.
                    videoUri = VideoLinkUtil.GetVideoLink(transaction.TrackingCode, HostServiceProvider.CountryCode);
                }
                catch
                {
                    // Ignore exception.	
                }

                ExchangeAsset assetInfo = null;
                var isInCache = false;
                lock (this._exchangeAssetList)
                {
                    isInCache = this._exchangeAssetList.TryGetValue(transaction.TrackingCode, out assetInfo);
                }

                // On a cache miss, master transactions read the current asset store and others
                // read the legacy store, matching how GetExchangeRecordDetails saves them.
                if (!isInCache)
                {
                    if (transaction.IsMaster)
                    {
                        assetInfo = exchangeManager.GetAssetInfo(transaction.AssetId);
                    }
                    else
                    {
                        assetInfo = exchangeManager.GetLegacyAssetInfo(transaction.AssetId);
                    }

                    if (assetInfo != null)
                    {
                        lock (this._exchangeAssetList)
                        {
                            // Checked again because another thread may have cached this code
                            // between the two locks, and Dictionary.Add would throw on the
                            // duplicate key.
                            if (!this._exchangeAssetList.ContainsKey(transaction.TrackingCode))
                            {
                                this._exchangeAssetList.Add(transaction.TrackingCode, assetInfo);
                            }
                        }
                    }
                }

                // Only assets with known info are checked against the pending-notification queue.
                // A pending one is skipped so it is not offered again.
                if (assetInfo != null)
                {
                    // Double check if the asset has been added to the pending content download queue.
                    var isPendingForNotification = false;
                    if (notificationManager != null)
                    {
                        isPendingForNotification =
                            notificationManager.IsContentPendingForNotification(ProductTypes.MasterVideo,
                                                                                transaction.TrackingCode);
                    }

                    if (isPendingForNotification)
                    {
                        continue;
                    }
                }

                var isDownloading = IsItemDownloading(transaction.TrackingCode);
                // Requester, request time and message are all taken from the most recent
                // transaction by TransactionTime.
                var orderedTransactions =
                    transaction.Transactions.OrderByDescending(detail => detail.TransactionTime);
                yield return new RecordContent
                                 {
                                     CoverImageUri = transaction.AssetCoverImageUrl,
                                     Exists = false,
                                     RemoteId = transaction.AssetId,
                                     Title = transaction.AssetTitle,
                                     Transactions = transaction.Transactions,
                                     Requester = orderedTransactions.FirstOrDefault().TransactionRequester,
                                     RequestTime = orderedTransactions.FirstOrDefault().TransactionTime,
                                     Message = orderedTransactions.FirstOrDefault().Message,
                                     ProductType = (int)ProductTypes.MasterVideo,
                                     OnlineVideoUri = videoUri,
                                     TrackingCode = transaction.TrackingCode,
                                     IsDownloading = isDownloading,
                                     WorkingId = !transaction.IsMaster ? "legacy" : null
                                 };
            }
        }

        /// <summary>
        /// Returns the library category path of the asset's most recently created installed entry
        /// and outputs that entry's Id. It gives null and 0 when the record is incomplete, no asset
        /// info is found, nothing is installed, or anything throws; exceptions are logged.
        /// </summary>
        private string HasAssetImported(RecordContent record, out int libraryRecordId)
        {
            string customCategoryPath = null;
            libraryRecordId = 0;

            try
            {
                if (record == null)
                {
                    return null;
                }

                if (string.IsNullOrWhiteSpace(record.RemoteId))
                {
                    return null;
                }

                if (string.IsNullOrWhiteSpace(record.TrackingCode))
                {
                    return null;
                }

                var containsAssetId = false;
                // Consumes the imported mark. When the mark was present, cached asset info is
                // reloaded below so it reflects the import.
                lock (this._importedAssetIds)
                {
                    containsAssetId = this._importedAssetIds.Contains(record.RemoteId);
                    if (containsAssetId)
                    {
                        this._importedAssetIds.Remove(record.RemoteId);
                    }
                }

                ExchangeAsset assetInfo;
                lock (this._exchangeAssetList)
                {
                    if (!this._exchangeAssetList.TryGetValue(record.TrackingCode, out assetInfo))
                    {
                        var exchangeManager = this.GetService<IExchangeContentManager>();
                        // A case-insensitive match on "legacy" selects the legacy store, mirroring
                        // the WorkingId set in GetNewExchangeContent.
                        if (string.Compare(record.WorkingId, "legacy", true) == 0)
                        {
                            assetInfo = exchangeManager.GetLegacyAssetInfo(record.RemoteId);
                        }
                        else
                        {
                            assetInfo = exchangeManager.GetAssetInfo(record.RemoteId);
                        }

                        if (assetInfo != null)
                        {
                            this._exchangeAssetList.Add(record.TrackingCode, assetInfo);
                        }
                    }
                    else if (containsAssetId)
                    {
                        // The item has been imported and removed from the Exchange.
                        // To make sure the details, e.g. destination category paths is correct,
                        // we have to update the details again.
                        var exchangeManager = this.GetService<IExchangeContentManager>();
                        if (string.Compare(record.WorkingId, "legacy", true) == 0)
                        {
                            assetInfo = exchangeManager.GetLegacyAssetInfo(record.RemoteId);
                        }
                        else
                        {
                            assetInfo = exchangeManager.GetAssetInfo(record.RemoteId);
                        }

                        if (assetInfo != null)
                        {
                            // Uses the indexer so the existing cache entry is replaced instead of
                            // triggering a duplicate-key error.
                            this._exchangeAssetList[record.TrackingCode] = assetInfo;
                        }
                    }
                }

                if (containsAssetId)
                {
                    lock (this._importedAssetIds)
                    {
                        this._importedAssetIds.Remove(record.RemoteId);
                    }
                }

                // The newest installed entry wins. For example, entries with Id 7 created first
                // and Id 9 created later give category 9, its path, and libraryRecordId 9.
                if (assetInfo != null && assetInfo.InstalledAssets.Count > 0)
                {
                    var category =
                        assetInfo.InstalledAssets.OrderByDescending(importInfo => importInfo.CreationTime).First().Id;
                    customCategoryPath = LibraryContentUtil.GetCategoryPath(this.GetService<DirectLibraryDataSource>(),
                                                                            category);
                    libraryRecordId = category;
                }
            }
            catch (Exception ex)
            {
                var writer = this.GetService<IWriter>();
                if (writer != null)
                {
                    writer.Write(ex, null, "{F34CF653-8928-41CF-8BC0-383700B04B08}");
                }
            }

            return customCategoryPath;
        }

        /// <summary>
        /// Refreshes the record's transactions from the saved copy, queues a Delete notification
        /// and then removes the saved transaction. The result is whatever AddNotificationJob
        /// returns, or false when the record is null, has no transactions, there is no notification
        /// manager, or an exception occurs first.
        /// </summary>
        private bool DeleteRecord(RecordContent record, bool sendEmail)
        {
            var deleted = false;
            if (record == null)
            {
                return deleted;
            }

            if (record.Transactions == null)
            {
                return deleted;
            }

            try
            {
                var transactionManager = this.GetService<ITransactionManager>();
                if (transactionManager != null)
                {
                    var savedRecord = transactionManager.GetTransactionByTrackingCode(record.TrackingCode);
                    if (savedRecord != null)
                    {
                        // Overwrites the caller's record in place, so the caller sees the saved
                        // transaction history afterwards.
                        record.Transactions = savedRecord.Transactions;
                    }
                }

                var notificationManager = this.GetService<OnlineNotificationManager>();
                if (notificationManager != null)
                {
                    deleted = notificationManager.AddNotificationJob(record, PushToAction.Delete, sendEmail);
                }

                if (transactionManager != null)
                {
                    // Unlike the acknowledge path, this removal is skipped when the notification
                    // step throws, so the saved transaction stays.
                    transactionManager.RemoveTransactionByTrackingCode(record.TrackingCode);
                }
            }
            catch (Exception ex)
            {
                var writer = this.GetService<IWriter>();
                writer.Write(ex, "Failed to delete an Exchange Push-To request from remote server.",
                             "{61B80879-29A1-418B-9DF0-E36A7D35D12A}");
            }

            return deleted;
        }

        #endregion
    }
}
