/*
 * Keeps an in-memory table of download transactions for workspace videos, keyed by external id,
 * alongside a cache of fetched asset details under the same key. InitializeData runs one caching
 * pass on the calling thread and then registers CacheNewTransations on the thread pool. That
 * callback runs each time waitObject is signalled or the check interval passes, and
 * UpdateTransaction signals it early. For each pushed transaction, SaveAssetTransactionRecord
 * calls FetchAssetFullDetail to build the asset from the master video service or the web player
 * metadata, then creates or extends the record. The cleanup overrides queue online notifications
 * for excluded or downloaded assets and rewrite local library data; records are guarded by
 * _accessLocker and asset details by locking that dictionary itself.
 */
using ElvaRia.Library.Api.Client;
using ElvaRia.Library.Api.Client.Models;
using ElvaRia.Library.Api.Client.Models.WebPlayerApi;
using ElvaRiaPackageUtil;
using ElvaRia.Data.Local;
using ElvaRia.Upload.Components.Data;
using ElvaRia.Workspace.Components;
using System;
using System.Collections;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;
using Models = ElvaRia.Library.Api.Client.Models;

namespace ElvaRia.Library.DownloadService.Host.Controllers
{
    internal class WorkspaceTransactionManager : BaseTransactionManager, IDisposable, ITransactionManager
    {
        private bool disposed = false;

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// Each teardown step has its own try/catch, so a failure in one, such as an already closed
        /// wait object, does not stop the rest. The disposed flag is set last, so once a run
        /// finishes, later calls do nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    // Raising the stop flag first makes any FetchAssetFullDetail call that starts
                    // after this return false at its entry check instead of making web calls.
                    _stopping = true;
                }
                catch { }

                try
                {
                    if (this.waitHandle != null)
                    {
                        // Unregistering with a null handle stops future callbacks without waiting
                        // for a callback that is already running.
                        this.waitHandle.Unregister(null);
                    }
                }
                catch { }

                try
                {
                    try
                    {
                        this.waitObject.Close();
                    }
                    catch { }
                    try
                    {
                        this.waitObject.SafeWaitHandle.Dispose();
                    }
                    catch { }
                }
                catch { }

                try
                {
                    this.services.Dispose();
                }
                catch { }


                disposed = true;
            }
        }


        /// <summary>
        /// Fetched asset details keyed by transaction external id. In this class entries are only
        /// added, so FetchAssetFullDetail skips any id already present.
        /// </summary>
        private Dictionary<string, MasterWorkspaceVideoAsset> _assetDetails;

        public void InitializeData()
        {
            CacheNewTransations(this.state, false);

            // executeOnlyOnce is false, so the callback repeats every CheckInterval or whenever
            // waitObject is set. The returned handle is kept for Unregister in Dispose.
            this.waitHandle = ThreadPool.RegisterWaitForSingleObject(this.waitObject, CacheNewTransations, this.state, this.CheckInterval, false);
        }

        public IEnumerable<RecordTransaction> GetTransactions()
        {
            // The snapshot is copied under the lock and yielded outside it, so the caller's loop
            // never holds the lock. Because this is an iterator, the copy is taken on the first
            // MoveNext, not when the method is called.
            IEnumerable<RecordTransaction> txns = null;
            lock (_accessLocker)
            {
                txns = _transactionRecords.Values.ToList();
            }
            foreach (var txn in txns)
            {
                yield return txn;
            }
            yield break;
        }

        public void RemoveTransaction(string assetId)
        {
            if (!string.IsNullOrWhiteSpace(assetId))
            {
                lock (_accessLocker)
                {
                    _transactionRecords.Remove(assetId);
                }
            }
        }

        /// <summary>
        /// Setting waitObject makes the registered callback run now rather than at the next
        /// interval; the result of Set is returned as is.
        /// </summary>
        public bool UpdateTransaction()
        {
            return this.waitObject.Set();
        }

        public RecordTransaction GetTransaction(string assetId)
        {
            RecordTransaction txn = null;
            lock (_accessLocker)
            {
                // A missing id leaves txn null, and that null is returned.
                _transactionRecords.TryGetValue(assetId, out txn);
            }
            return txn;
        }

        public T GetAssetDetails<T>(string assetId)
        {
            var details = default(T);

            MasterWorkspaceVideoAsset obj = null;
            lock (_assetDetails)
            {
                if (_assetDetails.TryGetValue(assetId, out obj))
                {
                    // The cast goes through object, so T must be MasterWorkspaceVideoAsset or a
                    // base type or interface of it; any other T throws InvalidCastException. A
                    // missing id returns default(T).
                    details = (T)(object)obj;
                }
            }
            return details;
        }
        /// <summary>
        /// The tracking-code lookups do nothing here: removal has no effect and the getters below
        /// return null or default(T).
        /// </summary>
        public void RemoveTransactionByTrackingCode(string trackingCode)
        {
        }

        public RecordTransaction GetTransactionByTrackingCode(string trackingCode)
        {
            return null;
        }

        public T GetAssetDetailsByTrackingCode<T>(string trackingCode)
        {
            return default(T);
        }


        public WorkspaceTransactionManager(IServiceProvider parentProvider) : base(parentProvider)
        {
            this._defaultProductName = "WORKSPACE";
            this._assetDetails = new Dictionary<string, MasterWorkspaceVideoAsset>();
        }
        ~WorkspaceTransactionManager()
        {
            Dispose(false);
        }

        

        /// <summary>
        /// The fetch result picks one of three outcomes. Null means the master video was not found
        /// and queues the transaction in _notFoundMasterVideoTransactions; false queues it in
        /// _failedTransactions, each at most once by Contains; true goes on to record it.
        /// </summary>
        protected override void SaveAssetTransactionRecord(OnlinePushToTransaction txn)
        {
            if (txn == null) return;

            var assetIsFetched = FetchAssetFullDetail(txn);
            if (!assetIsFetched.HasValue)
            {
                if (!_notFoundMasterVideoTransactions.Contains(txn))
                {
                    _notFoundMasterVideoTransactions.Add(txn);
                }
                return;
            }
            if (!assetIsFetched.Value)
            {
                if (!_failedTransactions.Contains(txn))
                {
                    _failedTransactions.Add(txn);
                }
                return;
            }

            var txnRequester = new Person()
            {
                DisplayName = txn.DisplayName,
                Email = txn.UserEmail
            };
            // An absent or unparsable DateCreated leaves TransactionTime at DateTime.MinValue;
            // this TryParse overload uses the current culture.
            var txnTime = DateTime.MinValue;
            if (!string.IsNullOrWhiteSpace(txn.DateCreated))
            {
                DateTime.TryParse(txn.DateCreated, out txnTime);
            }
            // TransactionId is the Guid as 32 uppercase hex digits without hyphens, the same form
            // CleanUpDownloadedAssets builds for RemoteId.
            TransactionDetails writeData = new TransactionDetails()
            {
                TransactionId = txn.Id.ToString("N").ToUpper(),
                TransactionRequester = txnRequester,
                TransactionTime = txnTime,
                Message = (string.IsNullOrWhiteSpace(txn.Message) ? null : txn.Message)
            };

            MasterWorkspaceVideoAsset assetDetails = null;
            lock (_assetDetails)
            {
                _assetDetails.TryGetValue(txn.ExternalId, out assetDetails);
            }

            // A fetched asset with a blank WorkspaceId is dropped here without being queued
            // anywhere.
            if (assetDetails == null || string.IsNullOrWhiteSpace(assetDetails.WorkspaceId)) return;

            // A thumbnail URL from the fetch is used first; otherwise the base class derives a
            // cover image from the tracking code. new Uri throws on a relative or malformed URL.
            Uri thumbnailUri = (assetDetails.Thumbnail != null && !string.IsNullOrWhiteSpace(assetDetails.Thumbnail.Url))
                ? new Uri(assetDetails.Thumbnail.Url)
                : base.GetCoverImageUri(txn.TrackingCode);
            
            lock (_accessLocker)
            {
                RecordTransaction record = null;
                // The record is keyed by external id but stores the workspace id as AssetId. The
                // first transaction for an id creates the record and starts the cover image fetch;
                // later ones only append their details, and Contains skips duplicates by
                // TransactionDetails equality.
                if (!this._transactionRecords.TryGetValue(txn.ExternalId, out record))
                {
                    record = new RecordTransaction()
                    {
                        AssetId = assetDetails.WorkspaceId,
                        ProductType = ProductTypes.ElvaRiaWorkspace,
                        Transactions = new List<TransactionDetails>() { writeData },
                        TrackingCode = txn.TrackingCode,
                        FileSize = txn.FileSize,
                        AssetItemCode = null,
                        AssetTitle = assetDetails.Name,
                        AssetSeriesName = null,
                        IsMaster = assetDetails.IsMaster,
                        AssetCoverImageUrl = thumbnailUri
                    };
                    this._transactionRecords.Add(txn.ExternalId, record);

                    base.FetchCoverImage(thumbnailUri);
                    return;
                }
                if (record.Transactions != null && !record.Transactions.Contains(writeData))
                {
                    record.Transactions.Add(writeData);
                }
            }
        }

        /// <summary>
        /// Returns true when the details are cached, either already or now. Returns false on a stop
        /// request, a missing service, a video with no chapters, a non-OK master lookup or any
        /// exception, which is logged. Returns null only when the master lookup answers NotFound.
        /// </summary>
        private bool? FetchAssetFullDetail(OnlinePushToTransaction txn)
        {
            var success = false;
            Models.MasterVideo masterContent = null;
            List<Resource> resourceItems = null;
            List<Models.Subtitle> subtitles = null;

            try
            {
                if (_stopping) return false;

                if (txn == null) return false;

                var client = this.GetService<IWebplayerApiClient>();
                if (client == null) return false;

                var onlineCommonService = this.GetService<IOnlineCommonService>();
                if (onlineCommonService == null) return false;

                bool assetExist;
                lock (_assetDetails)
                {
                    assetExist = _assetDetails.ContainsKey(txn.ExternalId);
                }
                if (assetExist) return true;

                // This sets the process-wide default proxy before the web calls, so it applies to
                // every WebRequest in the process, not only these clients.
                WebRequest.DefaultWebProxy = ProxyUtil.GetCurrentProxySettings();

                ElvaRia.Library.Api.Client.Video videoContent = client.GetVideoMetadataByTrackingCode(txn.TrackingCode);
                // A video with no chapters counts as a failure, since the asset's chapter list is
                // built from these chapters below.
                if (videoContent == null || videoContent.Chapters == null || videoContent.Chapters.Count() <= 0)
                {
                    GetService<IWriter>().Write(null, string.Format("No chapter information are available. External Id: {0}; Tracking Code: {1}", txn.ExternalId, txn.TrackingCode), "{9533D72C-1EE3-4E7F-9314-D11C37ADA7F4}");
                    return false;
                }

                ulong masterId;
                // Only master transactions whose external id parses as an unsigned number use the
                // master video service. A master whose id does not parse falls through to the web
                // player metadata branch.
                if (txn.IsMaster && ulong.TryParse(txn.ExternalId, out masterId))
                {
                    ElvaRia.Library.Api.Client.Models.MasterObject<Models.MasterVideo> mastersResult = onlineCommonService.GetMasterVideo(masterId, txn.UserEmail);
                    if (mastersResult.ResultStatus == HttpStatusCode.OK)
                    {
                        masterContent = mastersResult.Data;
                    }
                    else if (mastersResult.ResultStatus == HttpStatusCode.NotFound)
                    {
                        return null;
                    }
                    else
                    {
                        return false;
                    }
                }

                ElvaRia.Library.Api.Client.Models.MasterWorkspaceVideoAsset masterWorkspaceAsset = null;
                // In the master branch, resources and subtitles come from the common service by
                // master content id; the subtitles are used only to resolve chapter subtitle URLs
                // below.
                if (masterContent != null)
                {
                    resourceItems = onlineCommonService.GetResources(masterContent.Id, txn.UserEmail);
                    subtitles = onlineCommonService.GetSubtitles(masterContent.Id, txn.UserEmail);

                    masterWorkspaceAsset = new Models.MasterWorkspaceVideoAsset(masterContent);
                    masterWorkspaceAsset.Resources = resourceItems;
                    masterWorkspaceAsset.CategoryName = "";
                }
                else
                {
                    // The non-master branch builds the asset from the web player metadata.
                    // WorkspaceId takes the external id, which SaveAssetTransactionRecord requires
                    // to be non-blank.
                    masterWorkspaceAsset = new Library.Api.Client.Models.MasterWorkspaceVideoAsset()
                    {
                        WorkspaceId = txn.ExternalId,
                        Name = videoContent.Title,
                        TrackingCode = videoContent.TrackingCode,
                        Description = videoContent.Description,
                        Duration = 0,
                        ProductionYear = ParseProductionYear(videoContent.ProductionYear),
                        IsMaster = false,
                        CategoryName = videoContent.Category.Name
                    };

                    subtitles = CreateSubtitleUrls(videoContent.Chapters);

                    if (videoContent.Rating != null)
                    {
                        masterWorkspaceAsset.Rating = new Models.VideoRating()
                        {
                            Code = videoContent.Rating.RatingCode,
                            Value = (int)videoContent.Rating.RatingId
                        };
                    }

                    if (!string.IsNullOrWhiteSpace(videoContent.SeriesName))
                    {
                        masterWorkspaceAsset.Series = new Models.VideoSeries()
                        {
                            Name = videoContent.SeriesName
                        };
                    }

                    // A thumbnail failure is logged but does not fail the fetch. The asset then
                    // has no thumbnail, and SaveAssetTransactionRecord falls back to the base
                    // cover image.
                    try
                    {
                        var thumbClient = this.GetService<IThumbApiClient>();
                        if (thumbClient != null)
                        {
                            var thumbUrl = thumbClient.GetUrlByTrackingCode(txn.TrackingCode);
                            masterWorkspaceAsset.Thumbnail = new Models.ThumbnailImage() { Url = thumbUrl };
                        }
                    }
                    catch (Exception ex)
                    {
                        GetService<IWriter>().Write(ex, string.Format("Failed to retrieve Workspace cover image URL. Tracking Code: {0}", txn.TrackingCode), "{7BABEBBA-A65B-4777-AF9C-3C268A08D0E0}");
                    }
                }

                masterWorkspaceAsset.CountryCode = txn.RegionCode;
                masterWorkspaceAsset.Chapters = new List<WPChapter>();

                // In both branches the chapters come from the web player metadata. Each chapter's
                // subtitle is looked up by checksum in whichever subtitle list was built above.
                foreach (var c in videoContent.Chapters)
                {
                    WPChapter chapter = new WPChapter()
                    {
                        Id = c.Id,
                        Title = c.Title,
                        Checksum = c.CheckSum,
                        Duration = c.DurationInSec,
                        SubTitle = base.GetSubtitleUrl(subtitles, c.CheckSum),
                        Resolutions = base.GetChapterResolutions(c)
                    };

                    masterWorkspaceAsset.Chapters.Add(chapter);
                }

                lock (_assetDetails)
                {
                    _assetDetails.Add(txn.ExternalId, masterWorkspaceAsset);
                }

                success = true;
            }
            catch (Exception ex)
            {
                GetService<IWriter>().Write(ex, string.Format("Failed to fetch asset detail. Asset External Id: {0}; Tracking Code: {1}", txn.ExternalId, txn.TrackingCode), "{411687FE-D890-409C-B33F-3C45365D6B0D}");
            }

            return success;
        }


        /// <summary>
        /// Each non-blank id from the exclusion manager is used as a transaction key and sent with
        /// Exclude. NotifyOnline also drops that record, so an id with no record is simply removed.
        /// </summary>
        protected override void CleanUpExcludedAssets()
        {
            IEnumerable<string> exclusionUserIdList = null;
            var exclusionRecordManager = this.GetService<IExcludedRecordManager>();
            if (exclusionRecordManager != null)
            {
                exclusionUserIdList = exclusionRecordManager.GetExclusionRecords();
            }
            if (exclusionUserIdList != null && exclusionUserIdList.Count() > 0)
            {
                foreach (var userId in exclusionUserIdList)
                {
                    if (!string.IsNullOrWhiteSpace(userId))
                    {
                        NotifyOnline(userId, PushToAction.Exclude);
                    }
                }
            }
        }
        protected override void CleanUpDownloadedAssets()
        {
            var workspaceContentManager = this.GetService<IWorkspaceContentManager>();
            if (workspaceContentManager == null)
            {
                return;
            }

            var addedAssetInfoList = workspaceContentManager.GetAllAssetInfo();
            if (addedAssetInfoList == null)
            {
                return;
            }

            // Assets with no version or a version below 1.2 are selected: "1.1" parses to 1.1 and
            // is migrated, while "1.2" is skipped. The query is lazy, so Count() and the loop each
            // run the filter again.
            var toBeUpdatedAssetInfoList = addedAssetInfoList.Where(a => (string.IsNullOrWhiteSpace(a.Version) || Convert.ToDouble(a.Version, CultureInfo.InvariantCulture) < 1.2));
            if (toBeUpdatedAssetInfoList == null || toBeUpdatedAssetInfoList.Count() <= 0)
            {
                return;
            }

            foreach (var assetInfo in toBeUpdatedAssetInfoList)
            {
                if (assetInfo == null)
                {
                    continue;
                }

                bool clearInfo = false;
                try
                {
                    var recordMgr = this.GetService<IRecordManager>();
                    if (recordMgr != null)
                    {
                        var remoteId = assetInfo.Id;
                        Guid fileId = Guid.Empty;
                        // A Guid id is turned into uppercase 32-digit form without hyphens so it
                        // matches the TransactionId format; any other id is used unchanged.
                        if (Guid.TryParse(assetInfo.Id, out fileId))
                        {
                            remoteId = fileId.ToString("N").ToUpper();
                        }

                        var recordContent = new RecordContent()
                        {
                            RemoteId = remoteId
                        };


                        // Only a non-null status leads to the version stamp; a null status leaves
                        // the asset to be tried again on a later run.
                        var rdStatus = recordMgr.GetRecordStatus(recordContent);
                        if (rdStatus != null)
                        {
                            if (rdStatus.Location != RecordLocation.None)
                            {
                                // An asset at version exactly 1.1 skips the CancelPublish
                                // notification but still gets its working folder and library
                                // copies updated.
                                if (string.Compare(assetInfo.Version, "1.1", true) != 0)
                                {
                                    NotifyOnline(recordContent.RemoteId, PushToAction.CancelPublish);
                                }

                                // Location is a flag set, so an asset held in both the working
                                // folder and the library gets both updates.
                                if ((rdStatus.Location & RecordLocation.WorkingFolder) > 0)
                                {
                                    workspaceContentManager.UpdateWorkingFolderItem(recordContent.RemoteId);
                                }

                                if ((rdStatus.Location & RecordLocation.Library) > 0)
                                {
                                    if (rdStatus.LibraryRecordId > 0)
                                    {
                                        UpdateLibraryItem(rdStatus.LibraryRecordId);
                                    }
                                }
                            }
                            // This is also set when Location is None, so assets not held locally
                            // are stamped 1.2 and not visited again.
                            clearInfo = true;
                        }
                    }
                }
                catch (Exception ex)
                {
                    GetService<IWriter>().Write(ex, null, "{C2C677AA-606E-4E20-8652-ADADE2C38C51}");
                }
                finally
                {
                    try
                    {
                        // clearInfo becomes true only after every update step has finished. An
                        // exception in any step leaves the version unchanged, so the asset is
                        // tried again next time.
                        if (clearInfo)
                        {
                            assetInfo.Version = "1.2";
                            workspaceContentManager.SaveAssetInfo(assetInfo);
                        }
                    }
                    catch (Exception ex)
                    {
                        GetService<IWriter>().Write(ex, null, "{94706291-53BF-40B0-87CD-7A4B5EC60890}");
                    }
                }
            }
        }

        /// <summary>
        /// The notification carries the record's AssetId (the workspace id), product type and
        /// transactions, not the key passed in. The record is removed in finally whether a
        /// notification was queued, skipped or failed.
        /// </summary>
        private void NotifyOnline(string assetId, PushToAction actionType)
        {
            try
            {
                RecordTransaction txn = null;
                bool txnExists = false;
                lock (_accessLocker)
                {
                    txnExists = this._transactionRecords.TryGetValue(assetId, out txn);
                }

                if (txnExists && txn != null)
                {
                    var pushRecordManager = this.GetService<OnlineNotificationManager>();
                    if (pushRecordManager != null)
                    {
                        RecordContent record = new RecordContent()
                        {
                            RemoteId = txn.AssetId,
                            ProductType = (int)ProductTypes.ElvaRiaWorkspace,
                            Transactions = txn.Transactions
                        };

                        pushRecordManager.AddNotificationJob(record, actionType, false);
                    }
                }
            }
            catch (Exception ex)
            {
                GetService<IWriter>().Write(ex, null, "{CE871757-3819-47AB-8A4C-2BE8FAE05E57}");
            }
            finally
            {
                lock (_accessLocker)
                {
                    this._transactionRecords.Remove(assetId);
                }
            }
        }

        /// <summary>
        /// Loads the package record, deletes its cached streams, recomputes each chapter's MD5 on
        /// the decrypted file, clears the home links and writes status and checksums back. Cache
        /// removal runs first because cache names are built from the stored checksums, before they
        /// are recomputed.
        /// </summary>
        private void UpdateLibraryItem(int libraryRecordId)
        {
            // Try to remove all dead link
            ClkPackage clkPackage = new ClkPackage();
            var dbReader = this.GetService<DirectLibraryDataSource>();

            clkPackage.ReadLibraryRecord(libraryRecordId, dbReader);
            // An ID of zero or below means the record did not load, so nothing is changed.
            if (clkPackage.ID <= 0)
            {
                GetService<IWriter>().Write(null, string.Format("Unable to load the video CLK package for the record - {0}.", libraryRecordId), "{A9823F1B-1B09-4714-A327-15A662A9E1C5}");
                return;
            }

            RemoveLocalCacheFiles(clkPackage, dbReader.LocalCacheDirPath);

            using (CvCrypto crypto = new CvCrypto())
            {
                using (CvCalculator cacluator = new CvCalculator())
                {
                    foreach (ClkPackage.Chapter chapter in clkPackage.Chapters)
                    {
                        try
                        {
                            if (chapter != null)
                            {
                                // Each chapter file is decrypted in place, hashed and encrypted
                                // again. A chapter that throws keeps its earlier checksum, and the
                                // loop goes on to the next one.
                                crypto.DecryptFile(chapter.Path);
                                chapter.Checksum = cacluator.MD5CalcFile(chapter.Path).ToUpper();
                                crypto.EncryptFile(chapter.Path);
                            }
                        }
                        catch
                        {
                        }
                    }
                }
            }

            clkPackage.HomeDirectLink = string.Empty;
            clkPackage.HomeHtmlLink = string.Empty;

            // Synchronized packages get the online home status; all others get 0.
            if (clkPackage.Synchronized)
            {
                clkPackage.HomeStatus = Convert.ToInt32(CvDbConstants.HomeStatus.StatusOnline);
            }
            else
            {
                clkPackage.HomeStatus = 0;
            }

            // Sync status is written before the chapter checksums, both through the same data
            // source.
            dbReader.UpdateVideoSyncStatus(clkPackage);
            dbReader.UpdateVideoChapterCheckSum(clkPackage);
        }

        private void RemoveLocalCacheFiles(ClkPackage clkPkg, string localCacheRootDir)
        {
            // One cache name is tried for each listed resolution: for checksum AB12 and 720, the
            // file is CV_AB12_MP4_720.cache in the cached-file directory.
            string[] cachedFileNameFormat = { "240", "360", "480", "720", "1080" };
            string cachedFileDir = FilePathFinder.GetCachedFileDirPath(localCacheRootDir);

            foreach (var attachment in clkPkg.Chapters)
            {
                // Chapters without a checksum are skipped because no cache name can be built. A
                // failed delete is logged for that file alone, and the rest still go on.
                if (attachment != null && !string.IsNullOrWhiteSpace(attachment.Checksum))
                {
                    foreach (var format in cachedFileNameFormat)
                    {
                        try
                        {
                            var cachedFileName = string.Format("CV_{0}_MP4_{1}.cache", attachment.Checksum, format);
                            var cachedFile = Path.Combine(cachedFileDir, cachedFileName);
                            if (File.Exists(cachedFile))
                            {
                                File.Delete(cachedFile);
                            }
                        }
                        catch (Exception ex)
                        {
                            GetService<IWriter>().Write(ex, string.Format("Error occurs while removing the cached files for chapter checksum - {0}.", attachment.Checksum), "{70254CA5-FDF3-4F3A-9E68-38C9ED3F0B94}");
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Returns null for a null or empty chapter list. If building fails partway, the failure is
        /// logged and the partial list is returned.
        /// </summary>
        private List<Models.Subtitle> CreateSubtitleUrls(List<Chapter> chapters)
        {
            List<Models.Subtitle> subtitles = null;
            try
            {
                if (chapters != null && chapters.Count > 0)
                {
                    subtitles = new List<Models.Subtitle>();
                    foreach (var chapter in chapters)
                    {
                        // Each subtitle's id is the chapter checksum, the same value later passed
                        // with the list to GetSubtitleUrl. Its URL is that checksum with an .srt
                        // suffix under a fixed host.
                        var subtitle = new Models.Subtitle()
                        {
                            Id = chapter.CheckSum,
                            FileUrl = string.Format("http://subtitles.media-provider.example/{0}.srt", chapter.CheckSum)
                        };
                        subtitles.Add(subtitle);
                    }
                }
            }
            catch (Exception ex)
            {
                GetService<IWriter>().Write(ex, "Failed to create subtitle Url.", "{9FA8ED13-8827-4199-B63E-E0E50104CCFE}");
            }
            return subtitles;
        }
    }
}
