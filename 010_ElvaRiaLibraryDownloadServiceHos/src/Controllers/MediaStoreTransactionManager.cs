/*
 * Builds and caches push-to transaction records for hosted-collection videos, together with the
 * full asset details behind them. InitializeData runs CacheNewTransations once on the calling
 * thread, then registers it with the thread pool. It then reruns every CheckInterval and whenever
 * UpdateTransaction signals waitObject. For each transaction, SaveAssetTransactionRecord first
 * calls FetchAssetFullDetail, which loads chapters, the master video, resources and subtitles into
 * _assetDetails; only then is a RecordTransaction added or extended under _accessLocker. Asset
 * details are locked on their own dictionary, separately from the records, and lookups by tracking
 * code return defaults.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using ElvaRia.Common.Extensions;
using ElvaRia.Library.Api.Client.Models;
using ElvaRia.Library.Api.Client.Models.WebPlayerApi;
using ElvaRia.Library.Api.Client;
using ElvaRia.Upload.Components.Net;
using System.Net.Cache;
using System.Net;

namespace ElvaRia.Library.DownloadService.Host.Controllers
{
    internal class MediaStoreTransactionManager : BaseTransactionManager, IDisposable, ITransactionManager
    {
        #region Implementation of IDisposable

        private bool disposed = false;

        /// <summary>
        /// Keyed by the transaction's ExternalId; an entry is added only after every remote call
        /// for that asset has succeeded, and nothing here removes one.
        /// </summary>
        private Dictionary<string, MasterVideoAsset> _assetDetails;

        ~MediaStoreTransactionManager()
        {
            Dispose(false);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// _stopping is set first so a running FetchAssetFullDetail returns false at its next
        /// check. The wait registration is then removed so the callback stops firing before
        /// waitObject is closed.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try { _stopping = true; }
                catch { }

                try 
                { 
                    if (waitHandle != null)
                        waitHandle.Unregister(null);
                }
                catch { }

                try 
                {
                    try { waitObject.Close(); }
                    catch { }

                    try { waitObject.SafeWaitHandle.Dispose(); }
                    catch { }
                }
                catch { }

                try { services.Dispose(); }
                catch { }

                disposed = true;
            }
        }

        #endregion

        public MediaStoreTransactionManager(IServiceProvider parentProvider)
            : base(parentProvider)
        {
            _defaultProductName = "HOSTED_COLLECTION";
            _assetDetails = new Dictionary<string, MasterVideoAsset>();
        }

        #region Impelmentation of ITransactionManager

        public void InitializeData()
        {
            // The first pass runs synchronously, so data is in place when this returns; false
            // fills the timed-out flag of the callback signature.
            CacheNewTransations(state, false);

            // executeOnlyOnce is false, so the callback repeats on every timeout or signal until
            // Dispose unregisters it.
            waitHandle = ThreadPool.RegisterWaitForSingleObject(
                  waitObject,
                  new WaitOrTimerCallback(CacheNewTransations),
                  state,
                  CheckInterval,
                  false);
        }

        /// <summary>
        /// Because this is an iterator, the snapshot is taken under the lock when enumeration
        /// begins, not when the method is called. Callers then walk the copy without holding the
        /// lock.
        /// </summary>
        public IEnumerable<RecordTransaction> GetTransactions()
        {
            List<RecordTransaction> results = null;
            lock (_accessLocker)
            {
                results = _transactionRecords.Values.ToList();
            }

            foreach (var item in results)
                yield return item;
        }

        /// <summary>
        /// Records added in this class are keyed by ExternalId, not by the numeric Id stored as
        /// AssetId; the cached asset details for the key stay in _assetDetails.
        /// </summary>
        public void RemoveTransaction(string assetId)
        {
            if (string.IsNullOrWhiteSpace(assetId))
                return;

            lock (_accessLocker)
            {
                _transactionRecords.Remove(assetId);
            }
        }

        public bool UpdateTransaction()
        {
            // Signalling waitObject wakes the registered wait, so CacheNewTransations runs now
            // instead of at the next interval; the return value is Set's success flag.
            return waitObject.Set();
        }

        public RecordTransaction GetTransaction(string assetId)
        {
            RecordTransaction result = null;

            lock (_accessLocker)
            {
                _transactionRecords.TryGetValue(assetId, out result);
            }

            return result;
        }

        /// <summary>
        /// Returns default(T) when nothing is cached. The cast throws InvalidCastException unless T
        /// is MasterVideoAsset or a type it converts to by reference.
        /// </summary>
        public T GetAssetDetails<T>(string assetId)
        {
            T result = default(T);

            MasterVideoAsset masterAsset = null;
            lock (_assetDetails)
            {
                if (_assetDetails.TryGetValue(assetId, out masterAsset))
                {
                    result = (T)((object)masterAsset);
                }
            }

            return result;
        }

        public void RemoveTransactionByTrackingCode(string trackingCode)
        {
            // no implementation is required 
        }

        public RecordTransaction GetTransactionByTrackingCode(string trackingCode)
        {
            // no implementation is required 
            return null;
        }

        public T GetAssetDetailsByTrackingCode<T>(string trackingCode)
        {
            // no implementation is required 
            return default(T);
        }

        #endregion

        protected override void SaveAssetTransactionRecord(OnlinePushToTransaction txn)
        {
            if (txn == null)
                return;

            // if fetch asset full detail fail, don't save transaction
            var retResult = FetchAssetFullDetail(txn);
            // null means the master video lookup answered NotFound and false means any other
            // failure; each list holds a given transaction at most once, and no record is created.
            if (retResult == null)
            {
                if (!_notFoundMasterVideoTransactions.Contains(txn))
                    _notFoundMasterVideoTransactions.Add(txn);
                return; 
            }
            if (retResult.Value == false)
            {
                if (!_failedTransactions.Contains(txn))
                    _failedTransactions.Add(txn);
                return;
            }

            // request person
            Person requester = new Person()
            {
                DisplayName = txn.DisplayName,
                Email = txn.UserEmail,
            };

            // transaction
            DateTime txnDate = DateTime.MinValue;
            // An empty or unparseable date leaves TransactionTime at DateTime.MinValue.
            if (!string.IsNullOrWhiteSpace(txn.DateCreated))
                DateTime.TryParse(txn.DateCreated, out txnDate);
            // The Id is formatted with the "N" specifier and upper-cased, and a blank message is
            // stored as null.
            TransactionDetails transactionDetail = new TransactionDetails()
            {
                TransactionId = txn.Id.ToString("N").ToUpper(),
                TransactionRequester = requester,
                TransactionTime = txnDate,
                Message = string.IsNullOrWhiteSpace(txn.Message) ? null : txn.Message,                
            };

            #region Asset Details

            MasterVideoAsset masterVideoAsset = null;
            lock (_assetDetails)
            {
                _assetDetails.TryGetValue(txn.ExternalId, out masterVideoAsset);
            }
            // A lookup miss or an asset with Id 0 means nothing is recorded, even though the fetch
            // reported success.
            if (masterVideoAsset == null || masterVideoAsset.Id == 0)
                return;

            // Prefers the thumbnail URL from the master video and falls back to GetCoverImageUri
            // for the tracking code; new Uri throws on a malformed thumbnail URL.
            Uri coverImageUri = masterVideoAsset.Thumbnail != null && !string.IsNullOrWhiteSpace(masterVideoAsset.Thumbnail.Url) ?
                new Uri(masterVideoAsset.Thumbnail.Url) : GetCoverImageUri(txn.TrackingCode);

            #endregion

            #region Transaction Record
            
            lock (_accessLocker)
            {
                RecordTransaction rt;
                // The first transaction for an ExternalId creates the record and starts a cover
                // image fetch. Later ones only append their details, so title, file size and cover
                // come from the first.
                if (!_transactionRecords.TryGetValue(txn.ExternalId, out rt))
                {
                    rt = new RecordTransaction()
                    {
                        AssetId = masterVideoAsset.Id.ToString(),
                        ProductType = ProductTypes.DigitalService,
                        Transactions = new List<TransactionDetails>() { transactionDetail },
                        TrackingCode = txn.TrackingCode,
                        FileSize = txn.FileSize,
                        AssetItemCode = masterVideoAsset.Id.ToString(),
                        AssetTitle = masterVideoAsset.Name,
                        AssetSeriesName = string.Empty,
                        SubjectId = txn.Metadata == null ? 0UL : txn.Metadata.SubjectId,
                        SubjectName = txn.Metadata == null ? null : txn.Metadata.Subject,
                        IsMaster = masterVideoAsset.IsMaster,
                        AssetCoverImageUrl = coverImageUri,
                    };

                    _transactionRecords.Add(txn.ExternalId, rt);

                    // Called only for new records, while _accessLocker is still held.
                    FetchCoverImage(coverImageUri);
                }
                else
                {
                    // Because transactionDetail is freshly built, the duplicate check depends on
                    // how TransactionDetails defines equality.
                    if (rt.Transactions != null && !rt.Transactions.Contains(transactionDetail))
                        rt.Transactions.Add(transactionDetail);
                }
            }

            #endregion
        }

        /// <summary>
        /// Returns true when details were already cached or were just loaded and stored, and null
        /// when the master video lookup answers NotFound. It returns false in every other case,
        /// including stopping, a missing service, no chapters, a non-master transaction and any
        /// logged exception.
        /// </summary>
        private bool? FetchAssetFullDetail(OnlinePushToTransaction txn)
        {
            bool result = false;
            MasterVideo masterVideo = null;
            List<Resource> resources = null;
            List<Subtitle> subtitles = null;
            try
            {
                if (_stopping)
                    return false;

                if (txn == null)
                    return false;

                var webPlayerClient = this.GetService<IWebplayerApiClient>();
                if (webPlayerClient == null)
                    return false;

                var onlineCommonClient = this.GetService<IOnlineCommonService>();
                if (onlineCommonClient == null)
                    return false;

                bool exist = false;
                lock (_assetDetails)
                {
                    exist = _assetDetails.ContainsKey(txn.ExternalId);
                }

                // exist
                if (exist) return true;

                // proxy setting
                System.Net.WebRequest.DefaultWebProxy = ProxyUtil.GetCurrentProxySettings();

                // Fetch network data from webplayer api
                var video = webPlayerClient.GetVideoMetadataByTrackingCode(txn.TrackingCode);
                // A video with no chapters counts as unusable and is logged.
                if (video == null || video.Chapters == null || video.Chapters.Count() <= 0)
                {
                    this.GetService<IWriter>().Write(null, string.Format("No chapter information are available. External Id: {0}; Tracking Code: {1}", txn.ExternalId, txn.TrackingCode), "{0B05F3D8-BBFB-4AAB-B06B-65064E030202}");
                    return false;
                }

                // fetch master info
                ulong masterExternalId = 0L;
                // Only master transactions whose ExternalId parses as an unsigned number load a
                // master video; every other transaction reaches the null check below and returns
                // false.
                if (txn.IsMaster && ulong.TryParse(txn.ExternalId, out masterExternalId))
                {
                    var r = onlineCommonClient.GetMasterVideo(masterExternalId, txn.UserEmail);
                    if (r.ResultStatus == System.Net.HttpStatusCode.OK)
                    {
                        masterVideo = r.Data;
                    }
                    else if (r.ResultStatus == System.Net.HttpStatusCode.NotFound)
                    {
                        return null;
                    }
                    else
                    {
                        return false;
                    }
                }

                // Filter Chapters
                MasterVideoAsset asset = null;
                if (masterVideo != null)
                {
                    // Resources and subtitles are fetched by the master's Id; subtitles are
                    // matched to chapters by checksum in the loop below.
                    resources = onlineCommonClient.GetResources(masterVideo.Id, txn.UserEmail);
                    subtitles = onlineCommonClient.GetSubtitles(masterVideo.Id, txn.UserEmail);
                    asset = new MasterVideoAsset(masterVideo);
                    asset.Resources = resources;
                }
                else
                {
                    this.GetService<IWriter>().Write(null, string.Format("Hosted Collection - No video information are available in master. External Id: {0}; Tracking Code: {1}", txn.ExternalId, txn.TrackingCode), "{2829B3E3-8B1A-4152-A01F-1FA18983039B}");
                    return false;
                }


                asset.CountryCode = txn.RegionCode;
                asset.Chapters = new List<WPChapter>();
                foreach (var chap in video.Chapters)
                {
                    var wpChap = new WPChapter()
                    {
                        Id = chap.Id,
                        Title = chap.Title,
                        Checksum = chap.CheckSum,
                        Duration = chap.DurationInSec,
                        SubTitle = this.GetSubtitleUrl(subtitles, chap.CheckSum),
                        Resolutions = this.GetChapterResolutions(chap),
                    };
                    asset.Chapters.Add(wpChap);
                }

                lock (_assetDetails)
                {
                    // Stored only after every chapter is built, so readers never see a partial
                    // asset.
                    _assetDetails.Add(txn.ExternalId, asset);
                }

                result = true;
            }
            catch (Exception ex)
            {
                this.GetService<IWriter>().Write(ex, string.Format("Hosted Collection - Failed to fetch asset detail. Asset External Id: {0}; Tracking Code: {1}", txn.ExternalId, txn.TrackingCode), "{2BACDF89-FC84-4A8A-9717-CC553C3E8BD2}");
            }

            return result;
        }
    }
}
