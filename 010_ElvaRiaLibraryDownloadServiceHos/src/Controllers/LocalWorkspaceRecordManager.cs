using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Diagnostics.CodeAnalysis;
using System.Linq;
using System.ServiceModel;

using ElvaRia.Library.Api.Client;

namespace ElvaRia.Library.DownloadService.Host.Controllers
{
    /// <summary>
    /// This record manager handles Download Requests regarding public workspace.
    /// </summary>
    internal class LocalWorkspaceRecordManager : IDisposable, IServiceProvider, IRecordManager
    {
        bool disposed;
        ServiceContainer services;

        //let's cache workspace assets in memory
        Dictionary<string, Workspace.Components.WorkspaceAsset> _workspaceAssetList;

        //Keeping track of downloading asstes.
        //There is a timing issue when we do record-import via WCF.
        //If the download task is finished and cancel token is removed before the import process,
        //the assets that been imported will still be returned as 'downloading'.
        List<string> _contentDownloadingList;

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            // After explicit disposal the finalizer is not needed, so it is suppressed.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The disposed flag makes repeated calls a no-op. Errors from disposing the container are
        /// swallowed so disposal always completes.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    services.Dispose();
                }
                catch { }

                disposed = true;
            }
        }

        #endregion //IDisposable Members

        #region IServiceProvider Members

        /// <summary>
        /// Returns null when there is no container, instead of throwing.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }

            return null;
        }

        #endregion //IServiceProvider Members

        #region IRecordManager Members
        RecordContent IRecordManager.GetRecordDetails(RecordContent record)
        {
            return GetWorkspaceRecordDetails(record);
        }

        IEnumerable<RecordContent> IRecordManager.GetNewRecords()
        {
            //Only for Workspace Push-To, the actual content items are not exists at this stage.
            //we have to call to web service to search for available items and get notification queue item from local DB instead.
            return GetNewWorkspaceContent();
        }
        
        void IRecordManager.UpdateRecord(string assetId, ProductTypes productType)
        {
            var workspaceContentManager = this.GetService<Workspace.Components.IWorkspaceContentManager>();
            if (workspaceContentManager != null)
            {
                // The cache entry is added or overwritten with whatever the store returns, so a
                // later lookup sees the refreshed value.
                var asset = workspaceContentManager.GetAssetInfo(assetId);
                lock (_workspaceAssetList)
                {
                    if (!_workspaceAssetList.ContainsKey(assetId))
                    {
                        _workspaceAssetList.Add(assetId, asset);
                    }
                    else
                    {
                        _workspaceAssetList[assetId] = asset;
                    }
                }
            }
        }

        bool IRecordManager.UpdateNotificationQueue()
        {
            //Does not apply to public folders.
            return false;
        }

        bool IRecordManager.DeleteRecord(RecordContent record)
        {
            bool result = false;
            // Returns false without notifying when there is no record or no transaction info.
            if (record == null)
            {
                return result;
            }
            //In case user delete an item that is not belongs to his download list.
            //nth to do if we cannot find Transaction info.
            if (record.Transactions == null)
            {
                return result;
            }

            try
            {
                var tm = this.GetService<ITransactionManager>();

                //Get-Set transactions - newer to older.
                if (tm != null)
                {
                    // The record's transactions are replaced by the stored ones, so the
                    // notification carries the most recent details. They are kept as they are when
                    // nothing is stored.
                    var transaction = tm.GetTransaction(record.RemoteId);
                    if (transaction != null)
                    {
                        //pass the most recently transaction details
                        record.Transactions = transaction.Transactions;
                    }
                }

                var notifier = this.GetService<OnlineNotificationManager>();
                if (notifier != null)
                {
                    result = notifier.AddNotificationJob(record, ElvaRia.Library.Api.Client.PushToAction.Delete, true);
                }

                // The transaction is removed only after the delete notification is queued with its
                // latest details. If an earlier step throws, this line is skipped and the
                // transaction stays.
                if (tm != null)
                {
                    tm.RemoveTransaction(record.RemoteId);
                }
            }
            catch (Exception ex)
            {
                var writer = this.GetService<IWriter>();
                writer.Write(ex, "Failed to delete a Workspace Push-To request from remote server.", "{8F74C51C-CA2D-44B8-9BA6-668888DEB414}");
            }

            return result;
        }

        RecordStatus IRecordManager.GetRecordStatus(RecordContent record)
        {
            // Starts as not local (None) with library id 0, and these values are returned unchanged if the
            // lookups below throw.
            var stat = new RecordStatus()
                {
                    Location = RecordLocation.None,
                    LibraryRecordId = 0
                };

            try
            {
                var workspaceManager = this.GetService<Workspace.Components.IWorkspaceContentManager>();
                if (workspaceManager != null && workspaceManager.AssetExists(record.RemoteId))
                {
                    stat.Location = RecordLocation.WorkingFolder;
                    //We will use built-in function to ensure to load correct path name.
                    stat.WorkingFolderName = ElvaRia.Components.CommonFolder.WorkspaceFolder.Instance.Name;
                }

                int id;
                string categoryPath = HasAssetImported(record.RemoteId, out id);
                if (!string.IsNullOrWhiteSpace(categoryPath))
                {
                    // Location is a flag set, so Library is added to whatever is already set. An
                    // imported item that is also on disk reports WorkingFolder|Library, and one
                    // that is not on disk reports Library.
                    stat.Location |= RecordLocation.Library;
                    stat.CategoryPath = categoryPath;
                    stat.LibraryRecordId = id;
                }
            }
            catch (Exception ex)
            {
                var writer = this.GetService<IWriter>();
                writer.Write(ex, "Fail to get record download status.", "{D7E5A402-760C-4795-8279-ED49C294F380}");
            }

            return stat;
        }

        void IRecordManager.AcknowledgeDownloadStatus(RecordContent record)
        {
            //PublisherUtils will alert user that the download is completed.
            //To ensure the transaction will not disappear next time user open the List Pane, 
            //a web service call is required to keep the transaction. Otherwise the transaction will
            //disappear once download complete.
            if (record == null)
            {
                return;
            }

            try
            {
                var data = this.GetWorkspaceRecordDetails(record);
                var tm = this.GetService<ITransactionManager>();
                
                //Get the last transaction detail - since we might want to keep the 'approved' status and the 'requester' until user Push-To or click 'Clear' button.
                if (tm != null)
                {
                    // The stored transactions replace those from the details lookup when
                    // available. This keeps the approved status and requester in the
                    // acknowledgement.
                    var transaction = tm.GetTransaction(data.RemoteId);
                    if (transaction != null)
                    {
                        data.Transactions = transaction.Transactions;
                    }
                }
                
                var notifier = this.GetService<OnlineNotificationManager>();
                if(notifier != null)
                {
                    notifier.AddNotificationJob(data, ElvaRia.Library.Api.Client.PushToAction.Id, true);
                }
                return;
            }
            catch (Exception ex)
            {
                IWriter writer = this.GetService<IWriter>();
                writer.Write(ex, "Fail to acknowledge download complete status.", "{E647A54C-BAD1-444C-95C2-A512AC061291}");

                //Let it goes to finnaly for clean up!!;
            }
            finally
            {
                var tm = this.GetService<ITransactionManager>();
                if (tm != null)
                {
                    tm.RemoveTransaction(record.RemoteId);
                }
            }
        }
        #endregion //IRecordManager Members

        #region public propeties
        public string BinaryDirPath { get; set; }
        #endregion //public propeties

        #region Constructor, Destructor and consturctor's supporting methods
        public LocalWorkspaceRecordManager(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);

            _workspaceAssetList = new Dictionary<string, Workspace.Components.WorkspaceAsset>();
            _contentDownloadingList = new List<string>();
        }

        ~LocalWorkspaceRecordManager()
        {
            Dispose(false);
        }
        #endregion //Constructor, Destructor and consturctor's supporting methods

        #region Helpers

        public void AddDownloadingItem(string assetId)
        {
            lock (_contentDownloadingList)
            {
                _contentDownloadingList.Add(assetId);
            }
        }

        public void DeleteDownloadingItem(string assetId)
        {
            lock (_contentDownloadingList)
            {
                // Add allows duplicates, so RemoveAll clears every copy of the id in one call.
                _contentDownloadingList.RemoveAll(item => item == assetId);
            }
        }

        private bool IsItemDownloading(string assetId)
        {
            bool found = false;
            lock (_contentDownloadingList)
            {
                found = _contentDownloadingList.Contains(assetId);
            }

            return found;
        }

        /// <summary>
        /// Returns the input record unchanged when it is null, has a blank RemoteId, or lacks asset
        /// details or a transaction. Callers cannot tell that case from success except by the
        /// object they get back.
        /// </summary>
        private RecordContent GetWorkspaceRecordDetails(RecordContent record)
        {
            RecordContent result = null;
            if (record == null)
            {
                return record;
            }

            if (string.IsNullOrWhiteSpace(record.RemoteId))
            {
                return record;
            }
            var writer = this.GetService<IWriter>();

            var transactionMgr = this.GetService<ITransactionManager>();
            var assetDetails = transactionMgr.GetAssetDetails<Library.Api.Client.Models.MasterWorkspaceVideoAsset>(record.RemoteId);
            if (assetDetails == null)
            {
                writer.Write(null, string.Format(@"Failed to retrieve Workspace asset details. Asset Id: {0}", record.RemoteId), "{31E25075-C018-4F97-8DA3-809B2D9A91A4}");
                return record;
            }
            var transaction = transactionMgr.GetTransaction(record.RemoteId);
            if (transaction == null)
            {
                writer.Write(null, string.Format(@"Failed to retrieve Workspace asset transaction record. Asset Id: {0}", record.RemoteId), "{9B920492-6697-4BD8-AE6A-E7FA458F089F}");
                return record;
            }
            // ASCII control characters are stripped from the name and description before they are
            // used in the record and the cache.
            var description = Upload.Components.CvSanitizer.RemoveAsciiControlCharacters(assetDetails.Description);
            var title = Upload.Components.CvSanitizer.RemoveAsciiControlCharacters(assetDetails.Name);

            Uri tmbUri = null;
            // A record's own cover image is kept. Otherwise it is looked up by tracking code, and
            // a blank result or any failure leaves it null.
            if (record.CoverImageUri == null)
            {
                //back-end will set this value to null if do not have thumbnail uri.
                try
                {
                    ElvaRia.Library.Api.Client.IThumbApiClient thumbClient = this.GetService<Library.Api.Client.IThumbApiClient>();
                    if (thumbClient != null)
                    {
                        string location = thumbClient.GetUrlByTrackingCode(record.TrackingCode);
                        tmbUri = string.IsNullOrWhiteSpace(location)
                                    ? null
                                    : new Uri(location);
                    }
                }
                catch { }
            }
            else
            {
                tmbUri = record.CoverImageUri;
            }

            // The record's own transactions and message are kept when present. Otherwise both are
            // taken from the stored transaction, with the message from its newest detail.
            var transactions = record.Transactions;
            var message = record.Message;
            if (record.Transactions == null)
            {
                transactions = transaction.Transactions;

                //In case we could not match up with record's transaction details.
                message = transaction.Transactions.OrderByDescending(detail => detail.TransactionTime).FirstOrDefault().Message;
            }

            result = new RecordContent
                {
                    CategoryName = assetDetails.CategoryName,
                    Description = description,
                    Exists = true,
                    ItemCode = record.ItemCode,
                    LocalId = record.LocalId,
                    RemoteId = record.RemoteId,
                    Requester = record.Requester,
                    Size = record.Size,
                    Title = title,
                    WorkingId = record.WorkingId,
                    RequestTime = record.RequestTime,
                    ProductType = (int)ProductTypes.PublicWorkspace,
                    OnlineVideoUri = record.OnlineVideoUri,
                    TrackingCode = record.TrackingCode,
                    CoverImageUri = tmbUri,
                    Transactions = transactions,
                    Message = message
                };

            //Because we will skip SearchAll in this.GetNewWorkspaceContent(), 
            //we might able to save few seconds by caching item details data here.
            //Even if we don't save few seconds, we still need to cache it to the hash.
            //otherwise, the item will be mistakely treat it as 'Downloading'.
            lock (_workspaceAssetList)
            {
                // The cache is only filled here, never overwritten, so an existing entry wins.
                // This branch runs only when the details, the transaction and the asset id were
                // all found, because the early returns leave the cache untouched.
                if (!_workspaceAssetList.ContainsKey(record.RemoteId))
                {
                    var workspaceContentManager = this.GetService<Workspace.Components.IWorkspaceContentManager>();

                    var asset = workspaceContentManager.GetAssetInfo(record.RemoteId);
                    if (asset == null)
                    {
                        // When the local store has no entry, one is built from the online details
                        // and saved. Later cache misses then find it in the store instead of
                        // getting null.
                        asset = new ElvaRia.Workspace.Components.WorkspaceAsset()
                            {
                                CategoryName = assetDetails.CategoryName,
                                Description = description,
                                Id = record.RemoteId,
                                Title = title,
                                Version = "1.2"
                            };
                        workspaceContentManager.SaveAssetInfo(asset);
                    }

                    _workspaceAssetList.Add(record.RemoteId, asset);
                }
            }

            return result;
        }

        /// <summary>
        /// This is an iterator, so nothing runs until the caller enumerates it. Services are
        /// resolved and transactions read on the first MoveNext, and the cache is updated as items
        /// are yielded.
        /// </summary>
        private IEnumerable<RecordContent> GetNewWorkspaceContent()
        {
            var tm = this.GetService<ITransactionManager>();
            var workspaceContentManager = this.GetService<Workspace.Components.IWorkspaceContentManager>();
            var notifier = this.GetService<OnlineNotificationManager>();
            foreach (var transaction in tm.GetTransactions())
            {
                // Transactions without an asset id or tracking code cannot be turned into a record
                // and are left out of the list.
                if (transaction == null || 
                    string.IsNullOrWhiteSpace(transaction.AssetId) || 
                    string.IsNullOrWhiteSpace(transaction.TrackingCode))
                {
                    continue;
                }

                Uri uri = null;
                try
                {
                    // If link creation throws, the record is still listed with a null
                    // OnlineVideoUri.
                    uri = VideoLinkUtil.GetVideoLink(transaction.TrackingCode, HostServiceProvider.CountryCode);
                }
                catch { }
                //let's try to find this asset from cache
                var exists = false;
                Workspace.Components.WorkspaceAsset asset;
                lock (_workspaceAssetList)
                {
                    exists = _workspaceAssetList.TryGetValue(transaction.AssetId, out asset);
                }

                if (!exists)
                {
                    asset = workspaceContentManager.GetAssetInfo(transaction.AssetId);
                    if (asset != null)
                    {
                        lock (_workspaceAssetList)
                        {
                            _workspaceAssetList.Add(transaction.AssetId, asset);
                        }
                    }
                }

                // The pending-notification check only runs for assets known locally. Unknown
                // assets are always listed.
                if (asset != null)
                {
                    //If local content is pending for contextual notification, we will skip it.
                    var isPending = false;
                    if(notifier!=null )
                    {
                        isPending = notifier.IsContentPendingForNotification(ProductTypes.PublicWorkspace, transaction.AssetId);
                    }
                    if (isPending)
                    {
                        continue;
                    }
                }

                // This is true while the id is in the list kept by AddDownloadingItem and
                // DeleteDownloadingItem, separate from the download task's own state.
                var downloading = IsItemDownloading(transaction.AssetId);

                // Requester, request time and message come from the newest detail by
                // TransactionTime.
                var transactionsDesc = transaction.Transactions.OrderByDescending(detail => detail.TransactionTime);
                var record = new RecordContent
                {
                    CoverImageUri = transaction.AssetCoverImageUrl,
                    Exists = false,
                    RemoteId = transaction.AssetId,
                    Title = transaction.AssetTitle,
                    Transactions = transaction.Transactions,
                    Requester = transactionsDesc.FirstOrDefault().TransactionRequester,
                    RequestTime = transactionsDesc.FirstOrDefault().TransactionTime,
                    Message = transactionsDesc.FirstOrDefault().Message,
                    ProductType = (int)ProductTypes.PublicWorkspace,
                    OnlineVideoUri = uri,
                    TrackingCode = transaction.TrackingCode,
                    Size = transaction.FileSize,
                    IsDownloading = downloading,
                    WorkingId = transaction.IsMaster
                                    ? null
                                    : "legacy"
                };

                yield return record;
            }

            yield break;
        }

        /// <summary>
        /// Returns the category path of the most recently created installed copy and sets
        /// libraryRecordId to its id. It returns null with id 0 for a blank id, an unknown asset,
        /// no installed copies, or any exception.
        /// </summary>
        private string HasAssetImported(string assetId, out int libraryRecordId)
        {
            string categoryPath = null;
            libraryRecordId = 0;
            try
            {
                if (string.IsNullOrWhiteSpace(assetId))
                {
                    return null;
                }

                Workspace.Components.WorkspaceAsset asset;
                lock (_workspaceAssetList)
                {
                    if (!_workspaceAssetList.TryGetValue(assetId, out asset))
                    {
                        //If we cannot find it in the cache, let's retrieve from DB.
                        asset = this.GetService<Workspace.Components.IWorkspaceContentManager>().GetAssetInfo(assetId);
                        if (asset != null)
                        {
                            _workspaceAssetList.Add(assetId, asset);
                        }
                    }
                }

                if (asset != null && asset.InstalledAssets.Count > 0)
                {
                    var recentAssetId =
                        asset.InstalledAssets.OrderByDescending(importInfo => Convert.ToDateTime(importInfo.CreationTime)).First().Id;
                    categoryPath = LibraryContentUtil.GetCategoryPath(this.GetService<ElvaRia.Data.Local.DirectLibraryDataSource>(), recentAssetId);

                    libraryRecordId = recentAssetId;
                }
            }
            catch (Exception ex)
            {
                IWriter writer = this.GetService<IWriter>();
                if (writer != null)
                {
                    writer.Write(ex, null, "{25B50C0F-ED26-4FB8-81A5-49E99A5A6586}");
                }
            }

            return categoryPath;
        }
        #endregion //Helpers
    }
}
