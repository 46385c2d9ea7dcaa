/*
 * Pulls new Push-To transactions for one customer and product from an online service, records them
 * through overridable hooks, and sends deletion notices for videos no longer found on the server.
 * CacheNewTransations drives each pass: it retries failed transactions first, then streams new
 * ones through GetNewRecordTransactions and GetFollowingTransactions, runs the one-time cleanup,
 * and finally handles missing master videos. _lastTransactionTime is the watermark shared between
 * passes, and _stopping is checked between items so a pass can end early. Services such as the log
 * writer and API clients are resolved through an own ServiceContainer that falls back to the
 * parent provider.
 */
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Linq;
using System.Threading.Tasks;
using System.Threading;
using System.Net;
using ElvaRia.Library.Api.Client;
using ElvaRia.Library.Api.Client.Models;
using ElvaRia.Library.Api.Client.Models.WebPlayerApi;

namespace ElvaRia.Library.DownloadService.Host.Controllers
{
    public class BaseTransactionManager : IServiceProvider
    {
        /// <summary>
        /// Starts at -1 from the constructor and is not read anywhere in this class.
        /// </summary>
        public int CheckInterval { get; set; }

        public Guid CustomerId { get; set; }

        //IServiceProvider //
        object IServiceProvider.GetService(Type serviceType)
        {
            // Returns null until the container exists; otherwise a ServiceContainer answers from
            // its own registrations and then asks the parent provider given to the constructor.
            if (services != null)
            {
                return services.GetService(serviceType);
            }

            return null;
        }

        protected T GetService<T>()
        {
            return IServiceProviderExtension.GetService<T>(this);
        }

        /*-------------------------------
         * Properties / Fields
         *-------------------------------*/
        protected ServiceContainer services;

        /// <summary>
        /// Checked between items in every loop so that a pass can be ended early.
        /// </summary>
        protected bool _stopping;
        protected object _accessLocker;
        protected object state;
        protected RegisteredWaitHandle waitHandle;
        protected AutoResetEvent waitObject;

        protected string _defaultProductName;
        /// <summary>
        /// Watermark of the newest DateCreated seen so far. MinValue has 0 ticks, so the first
        /// query asks for transactions from tick 0 onward.
        /// </summary>
        protected DateTime _lastTransactionTime;
        /// <summary>
        /// Set after the first cleanup attempt, whether it succeeded or failed, so the cleanup
        /// hooks run at most once per instance.
        /// </summary>
        protected bool _HasCleanupFinished;

        /// <summary>
        /// Transactions to be retried at the start of the next pass, before new ones are fetched.
        /// </summary>
        protected HashSet<OnlinePushToTransaction> _failedTransactions;
        /// <summary>
        /// Transactions whose videos are reported as deleted online by CleanUpDeletedMasterVideos,
        /// which then empties the set.
        /// </summary>
        protected HashSet<OnlinePushToTransaction> _notFoundMasterVideoTransactions;
        protected Dictionary<string, RecordTransaction> _transactionRecords;

        /*-------------------------------
         * Constructor(s)
         *-------------------------------*/
        public BaseTransactionManager(IServiceProvider parentProvider)
        {
            // Creating the container here gives this instance its own registrations while still
            // resolving unregistered services through the parent provider.
            this.services = new ServiceContainer(parentProvider);
            this._stopping = false;
            this._accessLocker = new object();
            this.state = new object();
            this.waitObject = new AutoResetEvent(false);
            this._failedTransactions = new HashSet<OnlinePushToTransaction>();
            this._notFoundMasterVideoTransactions = new HashSet<OnlinePushToTransaction>();
            this._transactionRecords = new Dictionary<string, RecordTransaction>();
            this._lastTransactionTime = DateTime.MinValue;

            this.CheckInterval = -1;
        }

        /*-------------------------------
         * Functions
         *-------------------------------*/
        #region Cover Image(s)
        protected Uri GetCoverImageUri(string trackingCode)
        {
            // Returns null if the tracking code is blank, no thumbnail client is registered, the
            // returned link is blank, or any step throws; a malformed link makes new Uri throw,
            // and that is logged here.
            try
            {
                if (!string.IsNullOrWhiteSpace(trackingCode))
                {
                    var thumbApi = this.GetService<IThumbApiClient>();
                    if (thumbApi != null)
                    {
                        // DefaultWebProxy is process-wide, so this also changes the proxy for
                        // every other WebRequest created in the process.
                        WebRequest.DefaultWebProxy = ProxyUtil.GetCurrentProxySettings();
                        var link = thumbApi.GetUrlByTrackingCode(trackingCode);
                        return string.IsNullOrWhiteSpace(link) ? null : new Uri(link);
                    }
                }
            }
            catch (Exception ex)
            {
                this.GetService<IWriter>().Write(ex, string.Format("Failed to retrieve cover image URI. Tracking Code: {0}", trackingCode), "{B584EEF1-F972-4756-8B49-C0F488471B75}");
            }
            return null;
        }

        protected void FetchCoverImage(Uri ciUri)
        {
            // Runs in the background and returns at once; the caller gets no task to wait on, and
            // errors are only logged.
            Task.Factory.StartNew(() =>
            {
                var writer = this.GetService<IWriter>();

                try
                {
                    if (ciUri != null)
                    {
                        var resourceManager = this.GetService<IResourceManager>();
                        resourceManager.DownloadResourceStream(ciUri);
                    }
                    else
                    {
                        writer.Write(null, "The cover image cannot be downloaded because no cover image download link is available.", "{A35F8C33-19C9-412D-B025-91AABCA90760}");
                    }
                }
                catch (Exception ex)
                {
                    writer.Write(ex, string.Format("Failed to download the cover image. Cover Image URL: {0}", ciUri.AbsoluteUri), "{E544D8CA-D8BB-4DB1-B9F8-DFD988C3DF97}");
                }
            });
        }
        #endregion

        #region Clean Up / Canceling / Deletion / Reverting
        protected void CleanUpOldPushToData()
        {
            // Both hooks run inside one try, so an exception in CleanUpExcludedAssets also skips
            // CleanUpDownloadedAssets, and neither is retried because the flag is still set.
            if (!_HasCleanupFinished)
            {
                try
                {
                    CleanUpExcludedAssets();
                    CleanUpDownloadedAssets();
                }
                catch (Exception ex)
                {
                    this.GetService<IWriter>().Write(ex, null, "{255FE396-C5E9-4173-8867-1E20E582BBC2}");
                }
                finally
                {
                    _HasCleanupFinished = true;
                }
            }
        }

        /// <summary>
        /// Empty hooks for derived managers; called only from CleanUpOldPushToData.
        /// </summary>
        protected virtual void CleanUpExcludedAssets()
        {
        }

        protected virtual void CleanUpDownloadedAssets()
        {
        }

        private void CleanUpDeletedMasterVideos()
        {
            var writer = this.GetService<IWriter>();
            try
            {
                if (_notFoundMasterVideoTransactions != null && _notFoundMasterVideoTransactions.Count > 0)
                {
                    foreach (var txn in _notFoundMasterVideoTransactions)
                    {
                        // Raising here jumps to the catch below, which logs the cancellation and
                        // leaves the set uncleared, so the same entries are reported again on a
                        // later pass.
                        if (_stopping) throw new OperationCanceledException();

                        if (txn != null)
                        {
                            // Notify Online //
                            NotifyOnline(txn, PushToAction.Deleted);
                            writer.Write(null, string.Format("The video does not exist in the server any more and needs to be deleted from Push-To notification server as well. Video Id: {0}", txn.ExternalId), "{DA011B01-7F04-4D53-9A12-6A4406F509A6}");
                        }
                    }
                    _notFoundMasterVideoTransactions.Clear();
                }
            }
            catch (Exception ex)
            {
                writer.Write(ex, null, "{A0364E38-8C28-44D6-B400-61B528EFCBF1}");
            }
        }

        private void NotifyOnline(OnlinePushToTransaction txn, PushToAction actionType)
        {
            try
            {
                // The ID is sent as 32 uppercase hex digits without hyphens, e.g.
                // 1b4e28ba-2fa1-11d2-883f-0016d3cca427 becomes 1B4E28BA2FA111D2883F0016D3CCA427.
                var td = new TransactionDetails
                {
                    TransactionId = txn.Id.ToString("N").ToUpper()
                };
                var tdList = new List<TransactionDetails>();
                tdList.Add(td);

                var progman = this.GetService<OnlineNotificationManager>();
                if (progman != null)
                {
                    var record = new RecordContent
                    {
                        RemoteId = txn.ExternalId,
                        ProductType = (int)GetProductType(),
                        Transactions = tdList,
                    };
                    // No job is queued when no OnlineNotificationManager is registered, and
                    // nothing is logged in that case.
                    progman.AddNotificationJob(record, actionType, false);
                }
            }
            catch (Exception ex)
            {
                this.GetService<IWriter>().Write(ex, null, "{5FC1A079-37C2-4731-8A55-D5D5A180FBD7}");
            }
        }
        #endregion

        /// <summary>
        /// Hook for derived managers that store one transaction; used both for retries and for new
        /// transactions.
        /// </summary>
        protected virtual void SaveAssetTransactionRecord(OnlinePushToTransaction txn)
        {
        }

        /// <summary>
        /// The signature matches WaitOrTimerCallback; state and timeout are not read. A
        /// cancellation thrown from a loop ends the pass and is logged by the outer catch.
        /// </summary>
        protected void CacheNewTransations(Object state, bool timeout)
        {
            if (_stopping) return;

            try
            {
                // Get the failed transactions (if any) //
                if (_failedTransactions != null && _failedTransactions.Count > 0)
                {
                    // The set is copied and emptied before the loop, so the loop works on a
                    // snapshot and the set is free to take new entries while the copy is
                    // processed.
                    var arr = _failedTransactions.ToList();
                    _failedTransactions.Clear();

                    foreach (var ta in arr)
                    {
                        if (_stopping) throw new OperationCanceledException();

                        if (ta != null)
                        {
                            this.SaveAssetTransactionRecord(ta);
                        }
                    }
                }

                // Get the new transactions //
                var updAssets = this.GetNewRecordTransactions();
                if (updAssets != null)
                {
                    foreach (var asset in updAssets)
                    {
                        if (_stopping) throw new OperationCanceledException();

                        if (asset != null)
                        {
                            // Transactions without a tracking code are logged and not saved, and
                            // they are not added to the retry set.
                            if (string.IsNullOrWhiteSpace(asset.TrackingCode))
                            {
                                this.GetService<IWriter>().Write(null, string.Format("Empty tracking code. Transaction Id: {0}; Product Name: {1}", asset.Id.ToString("N").ToUpper(), this.GetProductType().ToString()), "{8B729A9B-CB13-40D2-8D5C-855CAF7F8B8B}");
                            }
                            else
                            {
                                this.SaveAssetTransactionRecord(asset);
                            }
                        }
                    }

                    // Clean-Up Old PushTo Data if any
                    this.CleanUpOldPushToData();
                }

                // Clean Up Deleted Master Videos if any
                this.CleanUpDeletedMasterVideos();
            }
            catch (Exception ex)
            {
                this.GetService<IWriter>().Write(ex, null, "{AD902859-F85E-46B4-A42E-E3082ED3C91A}");
            }
        }

        private IEnumerable<OnlinePushToTransaction> GetNewRecordTransactions()
        {
            // The start time is captured before enumeration, so the watermark raised in the loop
            // only affects the next pass.
            var startTime = _lastTransactionTime;
            var records = GetFollowingTransactions(CustomerId, _defaultProductName, startTime);
            if (records != null)
            {
                foreach (var record in records)
                {
                    if (_stopping) throw new OperationCanceledException();

                    DateTime transDateTime = DateTime.MinValue;
                    // If DateCreated does not parse, transDateTime stays MinValue and the
                    // watermark does not move for that record.
                    DateTime.TryParse(record.DateCreated, out transDateTime);
                    if (transDateTime > _lastTransactionTime) // Lastest so far //
                    {
                        _lastTransactionTime = transDateTime;
                    }

                    // Standardize Product Id //
                    Guid externalGuid;
                    // For workspace, a GUID-shaped ID is rewritten to uppercase N format, e.g.
                    // "1b4e28ba-2fa1-11d2-883f-0016d3cca427" becomes
                    // "1B4E28BA2FA111D2883F0016D3CCA427"; numeric IDs are left unchanged.
                    if (this.GetProductType() == ProductTypes.Worksapce && Guid.TryParse(record.ExternalId, out externalGuid))
                    {
                        // Standardize Format //
                        record.ExternalId = externalGuid.ToString("N").ToUpper();
                    }

                    yield return record;
                }
            }
        }

        protected IEnumerable<OnlinePushToTransaction> GetFollowingTransactions(Guid customerId, string productName, DateTime startTime)
        {
            // Because this is an iterator, the check and the service call below run on the first
            // MoveNext, not when the method is called.
            if (_stopping) throw new OperationCanceledException();

            var startTimeTicks = startTime.Ticks;

            WebRequest.DefaultWebProxy = ProxyUtil.GetCurrentProxySettings();
            var proxyClient = this.GetService<IOnlineCommonService>();
            if (proxyClient != null)
            {
                // The watermark is sent as ticks, e.g. DateTime.MinValue sends 0.
                var transactions = proxyClient.GetPushToTransactions(customerId.ToString(), productName, startTimeTicks);
                if (transactions != null && transactions.Any()) // New tranactions found //
                {
                    transactions.ToArray();
                    // Only transactions with Notified equal to 0 are passed on; all others are
                    // dropped without a log entry.
                    var list = transactions.Where(trans => trans.Notified == 0);
                    foreach (var trans in list)
                    {
                        ulong numericId;
                        // "12345" passes as a number for every product; "-5" or "abc" fails; a
                        // GUID string passes only for workspace.
                        Guid wsId;
                        // An ExternalId must parse as an unsigned 64-bit number (or as a GUID for
                        // workspace), and RegionCode must not be blank; otherwise the transaction
                        // is logged and dropped.
                        if (!ulong.TryParse(trans.ExternalId, out numericId) && !(this.GetProductType() == ProductTypes.Worksapce && Guid.TryParse(trans.ExternalId, out wsId)))
                        {
                            this.GetService<IWriter>().Write(null, string.Format("Invalid Exchange Id (Tracking Code: {1}): {0}", trans.ExternalId, trans.TrackingCode), "{77BE31AC-1A36-4786-985C-DA5E6DAEF251}");
                            continue;
                        }
                        if (string.IsNullOrWhiteSpace(trans.RegionCode))
                        {
                            this.GetService<IWriter>().Write(null, string.Format("Unknown region code (Tracking Code: {1}): {0}", trans.ExternalId, trans.TrackingCode), "{E5D5D5C2-5959-46D2-9188-BF988E6D2EA9}");
                            continue;
                        }
                        yield return trans;
                    }
                }
            }
        }

        private ProductTypes GetProductType()
        {
            // The match is exact and case-sensitive, so "workspace" or a null name gives Unknown.
            switch (_defaultProductName)
            {
                case "HOSTED_COLLECTION":
                    return ProductTypes.HostedCollection;
                case "EXCHANGE":
                    return ProductTypes.Exchange;
                case "WORKSPACE":
                    return ProductTypes.Worksapce;
                default:
                    return ProductTypes.Unknown;
            }
        }

        protected short? ParseProductionYear(string productionYearValue)
        {
            short? prodYear = null;
            try
            {
                short tempYear;
                // TryParse only accepts values from -32768 to 32767, so "2015" gives 2015, while
                // "40000", "" or null give null without an exception.
                if (short.TryParse(productionYearValue, out tempYear))
                {
                    prodYear = tempYear;
                }
            }
            catch (Exception ex)
            {
                this.GetService<IWriter>().Write(ex, string.Format("Failed to parse production year. Producton Year Value: {0}", productionYearValue), "{1E2E9A46-2760-4AAA-8B29-6551ECA2D77F}");
            }
            return prodYear;
        }

        protected string GetSubtitleUrl(List<Subtitle> subtitles, string checksum)
        {
            string ret = null;
            try
            {
                if (subtitles == null || subtitles.Count == 0) return null;
                // Subtitle IDs are compared with the checksum ignoring case, so "abc" matches
                // "ABC"; the first match wins, and no match returns null.
                var sub = subtitles.Where(s => string.Compare(s.Id, checksum, true) == 0).FirstOrDefault();
                if (sub != null)
                {
                    ret = sub.FileUrl;
                }
            }
            catch (Exception ex)
            {
                this.GetService<IWriter>().Write(ex, string.Format("Failed to map chapter subtitle. Chapter Checksum: {0}", checksum), "{2282427A-2DFB-43B7-9BFD-F88F53743179}");
            }
            return ret;
        }

        protected WPResolutions GetChapterResolutions(Chapter chapter)
        {
            // val is created before any chapter property is read, so if a read throws, the
            // exception is logged and the partly filled object is returned.
            WPResolutions val = null;
            try
            {
                val = new WPResolutions();
                // Each of the five tiers takes its URL and flag from the chapter, with its name
                // set to the tier height as text, e.g. "240".
                val._240p = new WPResolutions.Resolution { Url = chapter.Url240p, Name = "240", Available = chapter.Has240p };
                val._360p = new WPResolutions.Resolution { Url = chapter.Url360p, Name = "360", Available = chapter.Has360p };
                val._480p = new WPResolutions.Resolution { Url = chapter.Url480p, Name = "480", Available = chapter.Has480p };
                val._720p = new WPResolutions.Resolution { Url = chapter.Url720p, Name = "720", Available = chapter.Has720p };
                val._1080p = new WPResolutions.Resolution { Url = chapter.Url1080p, Name = "1080", Available = chapter.Has1080p };
            }
            catch (Exception ex)
            {
                this.GetService<IWriter>().Write(ex, string.Format("Failed to map chapter resolution. Chapter Checksum: {0}", chapter.CheckSum), "{85580641-C405-40F5-A56E-D7DBB9C2145E}");
            }
            return val;
        }
    }
}
