/*
 * Keeps an in-memory table of Exchange download records keyed by tracking code, filled from
 * push-to transactions by SaveAssetTransactionRecord. Each transaction first goes through
 * FetchAssetFullDetail, which downloads web-player metadata and either the master or the legacy
 * video detail and caches a MasterVideoAsset per tracking code in _assetDetails. InitializeData
 * starts the polling: the base callback runs once at once and then on every CheckInterval or
 * whenever UpdateTransaction signals waitObject. Two locks are used: _accessLocker for
 * _transactionRecords and the _assetDetails dictionary itself for the asset cache. The cleanup
 * overrides queue online notifications for excluded or legacy assets, and each notification drops
 * the matching record.
 */
using ElvaRia.Exchange.Components;
using ElvaRia.Library.Api.Client;
using ElvaRia.Library.Api.Client.Models;
using ElvaRia.Library.Api.Client.Models.WebPlayerApi;
using ElvaRia.Upload.Components;
using ElvaRia.Workspace.Components;
using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Threading;
using Resolution = ElvaRia.Library.Api.Client.Models.WebPlayerApi.WPResolutions.Resolution;

namespace ElvaRia.Library.DownloadService.Host.Controllers
{
    /// <summary>
    /// Most state used here comes from the base class, including the polling handles, the
    /// transaction table, its lock and the not-found and failed transaction lists.
    /// </summary>
    internal class ExchangeTransactionManager : BaseTransactionManager, IDisposable, ITransactionManager
    {
        private bool disposed = false;
        /// <summary>
        /// Cache of fetched asset detail keyed by tracking code; an entry is only ever added, never
        /// replaced, so each tracking code is fetched online at most once.
        /// </summary>
        private Dictionary<string, MasterVideoAsset> _assetDetails;

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Each teardown step has its own empty catch so that a failure in one still lets the rest
        /// run; the disposed flag makes later calls do nothing, and both the explicit and the
        /// finalizer path do the same work.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (disposed)
                return;

            try
            {
                // Setting _stopping makes any FetchAssetFullDetail that starts later return false
                // before touching online services.
                this._stopping = true;
            }
            catch
            {
            }

            try
            {
                if (this.waitHandle != null)
                {
                    // Unregistering with null stops future callbacks without signalling any handle
                    // when that finishes.
                    waitHandle.Unregister(null);
                }
            }
            catch
            {
            }
            finally
            {
                // Runs in finally so the wait handle is closed even when unregistering throws.
                try
                {
                    this.waitObject.Close();
                }
                catch
                {
                }

                try
                {
                    this.waitObject.SafeWaitHandle.Dispose(); 
                }
                catch
                {
                }
            }

            // The service container is disposed last, after polling has been stopped.
            try
            {
                this.services.Dispose();
            }
            catch
            {

            }

            disposed = true;
        }

        public void InitializeData()
        {
            // Runs one pass directly on the calling thread, passing false as the timed-out flag,
            // before periodic polling starts.
            this.CacheNewTransations(this.state, false);
            // executeOnlyOnce is false, so the thread pool calls CacheNewTransations again after
            // each CheckInterval timeout and on each signal of waitObject until the registration
            // is removed in Dispose.
            this.waitHandle = ThreadPool.RegisterWaitForSingleObject(this.waitObject, new WaitOrTimerCallback(this.CacheNewTransations), this.state, this.CheckInterval, false);
        }

        /// <summary>
        /// Deferred iterator: the lock is taken only when enumeration starts, and the values are
        /// copied into a list so callers enumerate a snapshot without holding the lock.
        /// </summary>
        public IEnumerable<RecordTransaction> GetTransactions()
        {
            //Store all values in memory.
            List<RecordTransaction> records = null;
            lock (this._accessLocker)
            {
                records = this._transactionRecords.Values.ToList();
            }

            foreach (RecordTransaction record in records)
            {
                yield return record;
            }
        }

        /// <summary>
        /// Records are removed only by tracking code, through RemoveTransactionByTrackingCode or
        /// NotifyOnline.
        /// </summary>
        public void RemoveTransaction(string assetId)
        {
            //Do not remove any transactions.
        }

        /// <summary>
        /// Signals the wait object so the registered polling callback runs now instead of waiting
        /// for CheckInterval; returns the result of Set.
        /// </summary>
        public bool UpdateTransaction()
        {
            return this.waitObject.Set();
        }

        /// <summary>
        /// Records are keyed by tracking code, so lookups by asset id always return null here.
        /// </summary>
        public RecordTransaction GetTransaction(string assetId)
        {
            return null;
        }

        /// <summary>
        /// Always returns the default of T; asset detail is available only through
        /// GetAssetDetailsByTrackingCode.
        /// </summary>
        public T GetAssetDetails<T>(string assetId)
        {
            return default(T);
        }

        /// <summary>
        /// Blank or null codes are ignored; an unknown code is a no-op because Dictionary.Remove
        /// just returns false.
        /// </summary>
        public void RemoveTransactionByTrackingCode(string trackingCode)
        {
            if (!string.IsNullOrWhiteSpace(trackingCode))
            {
                lock (this._accessLocker)
                {
                    _transactionRecords.Remove(trackingCode);
                }
            }
        }

        public RecordTransaction GetTransactionByTrackingCode(string trackingCode)
        {
            RecordTransaction txn = null;
            lock (this._accessLocker)
            {
                // trackingCode must not be null, since Dictionary.TryGetValue throws on a null
                // key; an unknown code yields null.
                this._transactionRecords.TryGetValue(trackingCode, out txn);
            }
            return txn;
        }

        public T GetAssetDetailsByTrackingCode<T>(string trackingCode)
        {
            T result = default(T);
            MasterVideoAsset asset = null;
            lock (this._assetDetails)
            {
                if (this._assetDetails.TryGetValue(trackingCode, out asset))
                {
                    // The cast goes through object, so T must be MasterVideoAsset or a type it
                    // converts to by reference, or an InvalidCastException is thrown; an uncached
                    // code returns default(T).
                    result = (T)(object)asset;
                }
            }
            return result;
        }

        public ExchangeTransactionManager(IServiceProvider parentProvider)
            : base(parentProvider)
        {
            // Product name given to the base class for this manager.
            this._defaultProductName = "EXCHANGE";
            this._assetDetails = new Dictionary<string, MasterVideoAsset>();
        }

        /// <summary>
        /// Finalizer path for when Dispose was never called; Dispose(true) suppresses it.
        /// </summary>
        ~ExchangeTransactionManager()
        {
            this.Dispose(false);
        }

        /// <summary>
        /// Turns one push-to transaction into a record entry, creating the record for a new
        /// tracking code or appending the transaction to an existing one.
        /// </summary>
        protected override void SaveAssetTransactionRecord(OnlinePushToTransaction txn)
        {
            if (txn == null)
                return;

            // Tri-state result: null means the master video was not found online, false means the
            // fetch failed, and true means asset detail is now in _assetDetails.
            bool? assetDetailRetrieved = this.FetchAssetFullDetail(txn);
            if (!assetDetailRetrieved.HasValue)
            {
                //No timestamp information is available. Keep it for the next round.
                if (!this._notFoundMasterVideoTransactions.Contains(txn))
                    this._notFoundMasterVideoTransactions.Add(txn);
                return;
            }
            else if (!assetDetailRetrieved.Value)
            {
                if (!this._failedTransactions.Contains(txn))
                    this._failedTransactions.Add(txn);
                return;
            }

            //Person for the transactions.
            Person transactor = new Person()
                                {
                                    DisplayName = txn.DisplayName,
                                    Email = txn.UserEmail
                                };

            // If DateCreated is blank or unparsable, TryParse leaves MinValue, so the transaction
            // still gets recorded with that timestamp.
            DateTime transactionTimestamp = DateTime.MinValue;
            if (!string.IsNullOrWhiteSpace(txn.DateCreated))
            {
                DateTime.TryParse(txn.DateCreated, out transactionTimestamp);
            }

            // The id is formatted with the "N" format string and upper-cased.
            TransactionDetails eachTransaction = new TransactionDetails()
            {
                TransactionId = txn.Id.ToString("N").ToUpper(),
                TransactionRequester = transactor,
                TransactionTime = transactionTimestamp,
                Message = string.IsNullOrWhiteSpace(txn.Message) ? null : txn.Message
            };

            MasterVideoAsset asset = null;
            lock (this._assetDetails)
            {
                this._assetDetails.TryGetValue(txn.TrackingCode, out asset);
            }

            // An asset with Id 0 is treated the same as a missing cache entry and no record is
            // written.
            if (asset == null || asset.Id == 0)
            {
                //The asset might have been deleted.
                return;
            }

            // An asset thumbnail URL wins over the base cover lookup; new Uri throws
            // UriFormatException if that URL is not an absolute URI.
            Uri coverImageUri = (asset.Thumbnail != null && !string.IsNullOrWhiteSpace(asset.Thumbnail.Url)) ? new Uri(asset.Thumbnail.Url) : this.GetCoverImageUri(txn.TrackingCode);

            lock (this._accessLocker)
            {
                //Handle the records.
                RecordTransaction theRecordTransaction;
                // The record is read and created under one lock so two transactions with the same
                // tracking code cannot both add a record.
                if (!this._transactionRecords.TryGetValue(txn.TrackingCode, out theRecordTransaction))
                {
                    //Add the record.
                    theRecordTransaction = new RecordTransaction()
                    {
                        AssetId = asset.Id.ToString(),
                        ProductType = ProductTypes.Exchange,
                        Transactions = new List<TransactionDetails>() { eachTransaction },
                        TrackingCode = txn.TrackingCode,
                        FileSize = txn.FileSize,
                        AssetItemCode = null,
                        AssetTitle = asset.Name,
                        AssetSeriesName = null, 
                        IsMaster = asset.IsMaster,
                        AssetCoverImageUrl = coverImageUri
                    };
                    // The cover image is fetched only when the record is first created, not for
                    // later transactions on the same tracking code.
                    this._transactionRecords.Add(txn.TrackingCode, theRecordTransaction);

                    //Fetch the cover image to local.
                    this.FetchCoverImage(coverImageUri);
                }
                else
                {
                    // A null Transactions list is left alone, and a transaction equal by Contains
                    // to one already listed is not added twice.
                    if (theRecordTransaction.Transactions != null && !theRecordTransaction.Transactions.Contains(eachTransaction))
                    {
                        theRecordTransaction.Transactions.Add(eachTransaction);
                    }
                }
            }
        }

        /// <summary>
        /// Returns true when detail is already cached or has just been cached, null only when a
        /// master video lookup returns NotFound, and false on every other failure, including any
        /// exception, which is logged.
        /// </summary>
        private bool? FetchAssetFullDetail(OnlinePushToTransaction txn)
        {
            bool retVal = false;

            MasterVideo media = null;
            List<Resource> resources = null;
            List<Subtitle> subtitles = null;

            try
            {
                // Checked before any online call so a shutdown in progress does not start new
                // requests.
                if (this._stopping)
                {
                    //The service is stopping.
                    return false;
                }

                if (txn == null)
                    return false;

                IWebplayerApiClient playbackClient = this.GetService<IWebplayerApiClient>();
                if (playbackClient == null)
                    return false;

                IOnlineCommonService onlineCommonService = this.GetService<IOnlineCommonService>();
                if (onlineCommonService == null)
                    return false;

                ulong assetId;
                // ExternalId must parse as an unsigned integer; it becomes the asset id used for
                // the video lookups and the fallback asset.
                if (!UInt64.TryParse(txn.ExternalId, out assetId))
                {
                    this.GetService<IWriter>().Write(null, string.Format("Failed to parse the external Id. External Id: {0}; Tracking Code: {1}", txn.ExternalId, txn.TrackingCode), "{6CDAA899-7D84-4BBD-B164-1BEA24918D67}");
                    return false;
                }

                //Check to see if the transaction has been fetched or not.
                bool hasFetched;
                lock (this._assetDetails)
                {
                    hasFetched = this._assetDetails.ContainsKey(txn.TrackingCode);
                }

                // A cache hit skips every online call, so detail for a tracking code is fetched
                // only once.
                if (hasFetched)
                    return true;

                // This sets the process-wide default proxy, so it also affects other WebRequest
                // users in the process.
                WebRequest.DefaultWebProxy = ProxyUtil.GetCurrentProxySettings();

                //Fetch the Master online.
                var video = playbackClient.GetVideoMetadataByTrackingCode(txn.TrackingCode);
                // At least one chapter is required; without it nothing is cached and the
                // transaction counts as failed.
                if (video == null || video.Chapters == null || video.Chapters.Count() <= 0)
                {
                    this.GetService<IWriter>().Write(null, string.Format("No chapter information are available. External Id: {0}; Tracking Code: {1}", txn.ExternalId, txn.TrackingCode), "{D1364EA2-6FEA-4968-A9BE-9FE2EE11D136}");
                    return false;
                }

                // Master transactions use GetMasterVideo, where NotFound gives null so the caller
                // parks the transaction in the not-found list.
                if (txn.IsMaster)
                {
                    var result = onlineCommonService.GetMasterVideo(assetId, txn.UserEmail);
                    if (result.ResultStatus == HttpStatusCode.OK)
                    {
                        media = result.Data;
                    }
                    else if (result.ResultStatus == HttpStatusCode.NotFound)
                    {
                        return null;
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    // Legacy transactions use the int-cast id plus the region code; here NotFound
                    // is not an error and media stays null, so the asset is built from web-player
                    // metadata below.
                    var result2 = onlineCommonService.GetMasterLegacyExchangeVideo((int)assetId, txn.UserEmail, txn.RegionCode);
                    if (result2.ResultStatus == HttpStatusCode.OK)
                    {
                        media = result2.Data;
                    }
                    else if (result2.ResultStatus == HttpStatusCode.NotFound)
                    {
                        ;
                    }
                    else
                    {
                        return false;
                    }
                }

                //Insert assetDetails to local cache.
                MasterVideoAsset newAsset = null;
                // Resources and subtitles are only fetched for a found video; on the fallback path
                // subtitles stay null when chapters are built.
                if (media != null)
                {
                    //Retrieve the resources.
                    resources = onlineCommonService.GetResources(media.Id, txn.UserEmail);

                    //Retrieve the subtitles.
                    subtitles = onlineCommonService.GetSubtitles(media.Id, txn.UserEmail);

                    newAsset = new MasterVideoAsset(media);
                    newAsset.Resources = resources;
                }
                else
                {
                    // Fallback asset built from web-player metadata and marked as not master, with
                    // duration 0.
                    newAsset = new MasterVideoAsset()
                    {
                        Id = assetId,
                        Name = video.Title,
                        TrackingCode = video.TrackingCode,
                        Description = video.Description,
                        Duration = 0, //Exchange has no duration information.
                        ProductionYear = ParseProductionYear(video.ProductionYear),
                        IsMaster = false
                    };

                    if (video.Rating != null)
                    {
                        newAsset.Rating = new VideoRating()
                        {
                            Code = video.Rating.RatingCode,
                            Value = (int)video.Rating.RatingId
                        };
                    }
                    if (!string.IsNullOrWhiteSpace(video.SeriesName))
                    {
                        newAsset.Series = new VideoSeries()
                        {
                            Name = video.SeriesName
                        };
                    }

                    // A cover lookup failure is logged and swallowed so the asset is still cached,
                    // just without a thumbnail.
                    try
                    {
                        //Get it from Thumb API client.
                        IThumbApiClient thumbApiClient = this.GetService<IThumbApiClient>();
                        if (thumbApiClient != null)
                        {
                            string cover = thumbApiClient.GetUrlByTrackingCode(txn.TrackingCode);
                            newAsset.Thumbnail = new ThumbnailImage()
                            {
                                Url = cover
                            };
                        }
                    }
                    catch (Exception ex)
                    {
                        this.GetService<IWriter>().Write(ex, string.Format("Failed to retrieve Exchange cover image URL. Tracking Code: {0}", txn.TrackingCode), "{37FC44D7-0091-4FC8-B7C2-7A29EBDC5794}");
                    }
                }

                // Both paths end here: the region code and the chapter list from web-player
                // metadata overwrite whatever the asset had.
                newAsset.CountryCode = txn.RegionCode;
                newAsset.Chapters = new List<WPChapter>();
                // Each chapter keeps its checksum, which also selects the chapter's subtitle URL
                // from the fetched subtitles.
                foreach (var ch in video.Chapters)
                {
                    //Handle the RESOLUTIONS.
                    WPChapter newch = new WPChapter()
                    {
                        Id = ch.Id,
                        Title = ch.Title,
                        Checksum = ch.CheckSum,
                        Duration = ch.DurationInSec,
                        SubTitle = this.GetSubtitleUrl(subtitles, ch.CheckSum),
                        Resolutions = GetChapterResolutions(ch)
                    };
                    newAsset.Chapters.Add(newch);
                }

                // Added only after every online call succeeded, so a failed fetch leaves no
                // partial entry and the next round tries again.
                lock (this._assetDetails)
                {
                    this._assetDetails.Add(txn.TrackingCode, newAsset);
                }

                retVal = true;
            }
            catch (Exception exx)
            {
                // Any exception, including one from the online clients, ends up here and makes the
                // method return false.
                this.GetService<IWriter>().Write(exx, string.Format("Failed to fetch asset detail. Asset External Id: {0}; Tracking Code: {1}", txn.ExternalId, txn.TrackingCode), "{3C808AB7-EC4A-4C88-8531-7855CDF9AC00}");
            }

            return retVal;
        }

        /// <summary>
        /// Each non-blank exclusion entry is passed as an asset id to NotifyOnline with
        /// DeleteState, which also drops the matching record.
        /// </summary>
        protected override void CleanUpExcludedAssets()
        {
            //Get all exclusion records.
            IEnumerable<string> exclusionRecord = null;

            IExcludedRecordManager service = this.GetService<IExcludedRecordManager>();
            if (service != null)
            {
                exclusionRecord = service.GetExclusionRecords();
            }

            if (exclusionRecord != null && exclusionRecord.Count() > 0)
            {
                foreach (var record in exclusionRecord)
                {
                    if (!string.IsNullOrWhiteSpace(record))
                    {
                        this.NotifyOnline(record, PushToAction.DeleteState);
                    }
                }
            }
        }

        /// <summary>
        /// Finds downloaded Exchange assets whose stored version is legacy, publishes metadata for
        /// those still present locally, and then marks each as version 1.1 so it is not processed
        /// again.
        /// </summary>
        protected override void CleanUpDownloadedAssets()
        {
            //The latest Legacy Exchange detail will store asset Id as remote id;
            //Older Exchange versions use asset Id to store it. So we need to do mapping when Exchange gets deleted.

            IExchangeContentManager exchangeManager = this.GetService<IExchangeContentManager>();
            if (exchangeManager == null)
                return;

            var assetList = exchangeManager.GetAllAssetInfo();
            if (assetList == null)
                return;

            // Blank versions count as legacy; for example "1.0" and "1.0.5" are legacy, while
            // "1.1" and "2" are not.
            var legacies = assetList.Where(a => (string.IsNullOrWhiteSpace(a.Version) || IsLegacyVersion(a.Version)));
            if (legacies == null || legacies.Count() <= 0)
                return;

            //Get all transactions.
            var transactions = this._transactionRecords.Values.ToList();
            if (transactions == null || transactions.Count() <= 0)
                return;

            foreach (var asset in legacies)
            {
                if (asset != null)
                {
                    try
                    {
                        // Matches only non-master transactions, comparing asset ids without regard
                        // to case, and takes the first match.
                        var transaction = transactions.Where(txn => !txn.IsMaster && string.Compare(txn.AssetId, asset.Id.ToString(), true) == 0).FirstOrDefault();
                        if (transaction != null)
                        {
                            try
                            {
                                IRecordManager recordManager = this.GetService<IRecordManager>();
                                if (recordManager != null)
                                {
                                    // The legacy working id is used because the matched
                                    // transaction is always non-master here.
                                    RecordContent content = new RecordContent()
                                    {
                                        RemoteId = asset.Id.ToString(),
                                        TrackingCode = transaction.TrackingCode,
                                        WorkingId = !transaction.IsMaster ? "legacy" : null //Legacy Exchange is not master.
                                    };
                                    var status = recordManager.GetRecordStatus(content);
                                    // Metadata is published only when the record status has a
                                    // location other than None; NotifyOnline then removes the
                                    // transaction record.
                                    if (status != null && status.Location != RecordLocation.None)
                                    {
                                        //Inform online.
                                        this.NotifyOnline(content.RemoteId, PushToAction.PublishMetaData);
                                    }
                                }
                            }
                            catch (Exception ex)
                            {
                                this.GetService<IWriter>().Write(ex, null, "{090F4451-0E72-4469-9AF4-AD978D306FB0}");
                            }
                            finally
                            {
                                //Remove the metadata no matter what by updating the Exchange asset version.

                                try
                                {
                                    // Runs for every asset that had a matching transaction, even
                                    // when the status check or notification threw; assets without
                                    // a match keep their version and are checked again next time.
                                    asset.Version = "1.1";
                                    exchangeManager.SaveAssetInfo(asset);
                                }
                                catch (Exception cx)
                                {
                                    this.GetService<IWriter>().Write(cx, null, "{F78B0FDA-0892-4F99-8546-352EEEE67432}");
                                }
                            }
                        }
                    }
                    catch (Exception ex)
                    {
                        this.GetService<IWriter>().Write(ex, null, "{F011A624-FFC9-43E7-B4B1-EC1C52D74968}");
                    }
                }
            }
        }

        /// <summary>
        /// Callers pass only non-blank strings, so Trim is never called on null.
        /// </summary>
        private static bool IsLegacyVersion(string version)
        {
            double number;
            // A plain number is tried first, culture-independently: "1.0" gives 1.0 < 1.1, so
            // legacy; "1.10" gives 1.1, so not legacy.
            if (double.TryParse(version, NumberStyles.Float, CultureInfo.InvariantCulture, out number))
                return number < 1.1;

            Version parsed;
            // Multi-part versions fall back to Version: "1.0.5" has minor 0 < 1, so it is legacy.
            if (Version.TryParse(version.Trim(), out parsed))
                return parsed < new Version(1, 1);

            // Strings that parse neither way are not treated as legacy.
            return false;
        }

        /// <summary>
        /// Queues an online notification for the first non-master record whose asset id matches,
        /// ignoring case, and removes that record whether or not queuing succeeded.
        /// </summary>
        private void NotifyOnline(string assetId, PushToAction actionType)
        {
            string trackingCodeToRemove = null;
            //Inform online.
            try
            {
                var transactions = this._transactionRecords.Values.ToList();
                if (transactions != null) //This should not really happen. Just in case.
                {
                    // When several records share the asset id, only the first match is notified
                    // and removed.
                    var transaction = transactions.Where(txn =>
                                                                !txn.IsMaster &&
                                                                string.Compare(txn.AssetId, assetId, true) == 0)
                                                    .FirstOrDefault();
                    if (transaction != null)
                    {
                        trackingCodeToRemove = transaction.TrackingCode;

                        OnlineNotificationManager notifyManger = this.GetService<OnlineNotificationManager>();
                        if (notifyManger != null)
                        {
                            RecordContent content = new RecordContent()
                            {
                                RemoteId = transaction.AssetId,
                                ProductType = (int)ProductTypes.Exchange,
                                Transactions = transaction.Transactions,
                                TrackingCode = trackingCodeToRemove
                            };

                            // The whole transaction history of the record goes with the
                            // notification job.
                            notifyManger.AddNotificationJob(content, actionType, false);
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                this.GetService<IWriter>().Write(ex, null, "{DEE8D293-56E6-4DE9-9A60-E018DF67BB52}");
            }
            finally
            {
                //Remove the transaction.
                if (!string.IsNullOrWhiteSpace(trackingCodeToRemove))
                {
                    // Runs in finally, so a failed notification still drops the record; if no
                    // match was found, nothing is removed.
                    this._transactionRecords.Remove(trackingCodeToRemove);
                }
            }
        }
    }
}
