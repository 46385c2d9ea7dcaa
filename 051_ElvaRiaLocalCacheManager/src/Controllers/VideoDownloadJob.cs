/*
 * Downloads the chapters of one library title into a local cache on a background thread, at the
 * highest resolution that every online chapter offers. Start creates the shared temp folder and
 * runs DoDownloadWork. That method fetches the online metadata, picks the resolution, lists the
 * existing cache files, works out which local chapters still need that resolution and downloads
 * each one to a temp file. Downloader and copier callbacks do the rest: a finished download is
 * copied into the cache folder, the copy is encrypted and the temp file is removed. Progress text
 * goes to the view model, and _currentState, written by both the worker thread and the callbacks,
 * decides which of the four events reports the outcome.
 */
namespace ElvaRia.LocalCache.Manager.Controllers
{
    using System;
    using System.Collections.Concurrent;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.ComponentModel.Design;
    using System.IO;
    using System.Linq;
    using System.Net;
    using System.Threading;
    using System.Threading.Tasks;
    using System.Windows;
    using ElvaRia.LocalCache.Manager.Models;
    using ElvaRia.LocalCache.Manager.Models.ControllerDataModels;
    using ElvaRia.LocalCache.Manager.ViewModels;
    using ElvaRia.Library.Api.Client;
    using ElvaRia.Upload.Components;
    using ElvaRia.Upload.Components.Controller.Database;
    using ElvaRia.Upload.Components.Controller.Files;
    using ElvaRia.Upload.Components.Data;
    using ElvaRia.Upload.Components.Net.Download;
    using ElvaRiaPackageUtil;
    
    /// <summary>
    /// One instance runs one job: Start, then optionally Stop. VideoNodeVM and
    /// LocalCacheDataRootPath must be set before Start because the worker thread reads them without
    /// checks. A null VideoNodeVM makes the worker fail at its first step, and the failure is
    /// reported through DownloadAborted.
    /// </summary>
    public class VideoDownloadJob : IDisposable, IServiceProvider
    {
        #region Member variables
        /*---------------------------------------------------------------------
        * Member Variables
        *-------------------------------------------------------------------*/
        protected ServiceContainer services;
        private bool disposed = false;

        /// <summary>
        /// Relative to the common application data folder. Every job shares this folder, which is
        /// why an open file with the same name there is treated as another job downloading the same
        /// chapter.
        /// </summary>
        private const string TEMP_DOWNLOAD_DIR_PATH = @"ElvaRia\LocalCacheManager";
        /// <summary>
        /// Appended to temp file names. DownloadFinished names the cache file by stripping only the
        /// last extension, so the ".cache" part remains in the cache file name.
        /// </summary>
        private const string TEMP_DOWNLOAD_EXTENSION = ".cache.download";

        private LibraryVideoNodeViewModel _videoNodeVM;
        private volatile bool _jobEnded = false;
        private volatile bool _jobStarted = false;
        /// <summary>
        /// The CurrentState property reads and writes this field under _syncLocker, while
        /// DoDownloadWork and the event handlers write it directly.
        /// </summary>
        private JobState _currentState;
        private IWebProxy _currentProxy;
        private string _downloadTempDirPath;
        /// <summary>
        /// Holds the downloader only while a chapter transfer is running, so Stop aborts whichever
        /// step is active. It is cleared to null once Execute returns.
        /// </summary>
        private VideoDownloader _currentDownloader;
        private FileCopierAsync _currentFileCopier;

        /// <summary>
        /// Together with _currentProcessingChapter, feeds the "(n/total)" part of the progress
        /// text. The counter is bumped for every chapter the loop reaches, skipped ones included.
        /// </summary>
        private int _totalChapters = 0;
        private int _currentProcessingChapter = 0;

        private readonly object _syncLocker;
        /// <summary>
        /// Set by Start. The cancel handlers abort this thread and clear the field.
        /// </summary>
        private Thread _downloadThread;
        #endregion


        #region Dispose function
        /// <summary>
        /// Cache to dispose all interfaces instantiated in-side object
        /// </summary>
        public void Dispose()
        {
            // Only sets the disposed flag. It does not stop the worker thread, downloader or
            // copier, so call Stop for a running job.
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        private void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                disposed = true;
            }
        }
        #endregion

        #region IServiceProvider Methods
        /*---------------------------------------------------------------------
         * Service provider interface methods
        *-------------------------------------------------------------------*/
        public object GetService(Type serviceType)
        {
            // A ServiceContainer falls back to the parent provider given to the constructor when a
            // type is not registered in it.
            return services != null ? services.GetService(serviceType) : null;
        }
        #endregion


        #region Return JobProcessedEventHandler objects
        /*---------------------------------------------------------------------
         * Events
        *-------------------------------------------------------------------*/
        public event EventHandler DownloadStarted;
        /// <summary>
        /// These events are raised from the download worker thread or from the downloader and
        /// copier handlers, never from Start, so subscribers should not assume the UI thread.
        /// </summary>
        public event EventHandler<JobCompletedEventArgs> DownloadCompleted;
        public event EventHandler DownloadCancelled;
        public event EventHandler<JobAbortedEventArgs> DownloadAborted;
        #endregion

        #region Event triggers
        protected virtual void OnDownloadStarted(EventArgs e)
        {
            if (DownloadStarted != null)
            {
                DownloadStarted(this, e);
            }
        }

        protected virtual void OnDownloadCompleted(JobCompletedEventArgs e)
        {
            if (DownloadCompleted != null)
            {
                DownloadCompleted(this, e);
            }
        }

        protected virtual void OnDownloadCancelled(EventArgs e)
        {
            if (DownloadCancelled != null)
            {
                DownloadCancelled(this, e);
            }
        }

        protected virtual void OnJobAborted(JobAbortedEventArgs e)
        {
            if (DownloadAborted != null)
            {
                DownloadAborted(this, e);
            }
        }
        #endregion


        #region Expose properties
        /*---------------------------------------------------------------------
         * Expose properties
        *-------------------------------------------------------------------*/
        /// <summary>
        /// Indicate to other components that the download job has ended
        /// </summary>
        public bool JobEnded
        {
            get
            {
                return this._jobEnded;
            }
            set
            {
                if (this._jobEnded != value)
                {
                    this._jobEnded = value;
                }
            }
        }

        /// <summary>
        /// Indicate to other components that the download job has started
        /// </summary>
        public bool JobHasStarted
        {
            get
            {
                return this._jobStarted;
            }
            set
            {
                if (this._jobStarted != value)
                {
                    this._jobStarted = value;
                }
            }
        }

        /// <summary>
        /// The current download state
        /// </summary>
        public JobState CurrentState
        {
            get
            {
                // Locking here makes this the place the worker loop polls between chapters for a
                // Cancelling state.
                lock (_syncLocker)
                {
                    return _currentState;
                }
            }
            set
            {
                lock (_syncLocker)
                {
                    if (_currentState != value)
                    {
                        _currentState = value;
                    }
                }
            }
        }

        /// <summary>
        /// The related view model of the download target
        /// </summary>
        public LibraryVideoNodeViewModel VideoNodeVM
        {
            get { return _videoNodeVM; }
            set 
            {
                if (_videoNodeVM != value)
                {
                    _videoNodeVM = value;
                }
            }
        }

        /// <summary>
        /// The path of binary data
        /// </summary>
        public string BinaryDataRootPath
        {
            get;
            set;
        }

        /// <summary>
        /// The path of local cache data
        /// </summary>
        public string LocalCacheDataRootPath
        {
            get;
            set;
        }
        #endregion


        #region Constructor
        /*---------------------------------------------------------------------
        * Constructor
        *-------------------------------------------------------------------*/
        public VideoDownloadJob(IServiceProvider parentProvider)
        {
            // Each job gets its own container chained to the parent, so a service added to one job
            // is not seen by others.
            services = new ServiceContainer(parentProvider);
            _syncLocker = new object();
        }
        #endregion

        #region Public methods
        /// <summary>
        /// Starting the download job
        /// </summary>
        public void Start()
        {
            // The temp folder is created on the calling thread, so a failure to create it throws
            // from Start instead of being reported as DownloadAborted.
            _downloadTempDirPath = GetCacheDownloadRootTempDirPath();
            // IsBackground is not set, so this is a foreground thread and keeps the process alive
            // until the job ends.
            _downloadThread = new Thread(DoDownloadWork);
            _downloadThread.Start();
        }

        /// <summary>
        /// Stopping the download job
        /// </summary>
        public void Stop()
        {
            // Only asks the active downloader or copier to abort. The cancellation then finishes
            // in VideoDownloader_DownloadCancelled or FileCopierAsync_FileCopyCancelled when those
            // objects raise their cancelled events. With neither one active, Stop does nothing.
            if(_currentDownloader != null)
            {
                _currentDownloader.Abort();
            }

            if (_currentFileCopier != null)
            {
                _currentFileCopier.Abort();
            }
        }

        /// <summary>
        /// Static, so it can run without a job instance. It deletes the whole shared temp folder
        /// recursively and only writes failures to the console.
        /// </summary>
        public static void DeleteTempCacheDownloadDirectory()
        {
            var tempPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), TEMP_DOWNLOAD_DIR_PATH);
            try
            {
                if(Directory.Exists(tempPath))
                {
                    Directory.Delete(tempPath, true);
                }
            }
            catch(Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }
        }
        #endregion

        #region Private methods
        private void DoDownloadWork()
        {
            // Every temp path handed to a downloader is recorded here, so the finally block can
            // remove leftovers however the method exits.
            var tempDownloadedFilePaths = new List<string>();
            try
            {
                // Starting is only an intermediate value. The job moves to InProgress once the
                // list of chapters to download is known.
                _currentState = JobState.Starting;
                _videoNodeVM.Message = "Starting to download...";

                // The cast assumes the node wraps a LibraryVideo. Anything else throws
                // InvalidCastException, which the outer catch reports as DownloadAborted.
                var libraryVideo = (LibraryVideo)_videoNodeVM.LibraryTreeNodeBaseData;
                // Read before GetOnlineVideo, which installs it as the process-wide default proxy.
                // A null result is passed on unchanged to the metadata call and to every
                // downloader.
                _currentProxy = GetCurrentProxySettings();
                var onlineVideo = GetOnlineVideo(libraryVideo.TrackingCode);
                // A null video, a null chapter list and zero chapters all lead to the outage
                // report in the final else branch.
                if (onlineVideo != null && onlineVideo.Chapters != null && onlineVideo.Chapters.Count() > 0)
                {
                    // None means no single resolution is available for every online chapter. The
                    // job ends here without touching the cache.
                    var highestOnlineResolution = GetHighestOnlineResolution(onlineVideo);
                    if(highestOnlineResolution == DataLocations.None)
                    {
                        var errorToReport = "Unable to Determine Video Resolution - Please run COSA to correct this.";
                        var errToThrow = new Exception(string.Format("No common resolution is applied for all chapters (Video Title: {0}; Tracking Code: {1})", onlineVideo.Title, libraryVideo.TrackingCode));
                        OnJobAborted(new JobAbortedEventArgs
                        {
                            Message = errorToReport,
                            Exception = errToThrow
                        });
                        return;
                    }
                    else if(libraryVideo.IsVideoObject)
                    {
                        Logger.Log(null, string.Format("The video's highest Online resolution is {0} (Video Title: {1}; Tracking Code: {2})", highestOnlineResolution, onlineVideo.Title, libraryVideo.TrackingCode), "{C43F2145-8271-4472-AE31-36BC89FD792E}");
                    }

                    // Null means the cache folder scan threw. An empty result only means nothing
                    // is cached yet, and the job goes on.
                    var cacheVideos = GetLocalCacheFiles(onlineVideo);
                    if(cacheVideos == null)
                    {
                        var errorToReport = "Local Cache repository is inaccessible";
                        var errToThrow = new Exception(string.Format("Unable to access the local cache contents (Content Title: {0}; Tracking Code: {1})", onlineVideo.Title, libraryVideo.TrackingCode));
                        OnJobAborted(new JobAbortedEventArgs
                        {
                            Message = errorToReport,
                            Exception = errToThrow
                        });
                        return;
                    }
                    else if (libraryVideo.IsVideoObject)
                    {
                        Logger.Log(null, string.Format("The video contains {0} chapters in ElvaRia Online and {1} chapters in Local Cache repository (Video Title: {2}; Tracking Code: {3})", onlineVideo.Chapters.Count(), cacheVideos.Count(), onlineVideo.Title, libraryVideo.TrackingCode), "{D1C72BA6-3A7C-4F6D-A634-243907D21377}");
                    }
                    else
                    {
                        Logger.Log(null, string.Format("The audio contains {0} chapters in ElvaRia Online and {1} chapters in Local Cache repository (Audio Title: {2}; Tracking Code: {3})", onlineVideo.Chapters.Count(), cacheVideos.Count(), onlineVideo.Title, libraryVideo.TrackingCode), "{BA57DA07-2707-4618-ADCF-ECC7B65822F8}");
                    }
                    

                    // Built from the local library chapters, which are matched to cache files by
                    // checksum. As a side effect it marks lower-resolution cache files for
                    // deletion.
                    var chapters = GetDownloadRequiredChapters(cacheVideos, highestOnlineResolution);
                    if(chapters == null)
                    {
                        var errorToReport = "Unable to determine chapters requiring cache download";
                        var errToThrow = new Exception(string.Format("Unable to determine the chapters that require online downloading for local cache (Content Title: {0}; Tracking Code: {1})", onlineVideo.Title, libraryVideo.TrackingCode));
                        OnJobAborted(new JobAbortedEventArgs
                        {
                            Message = errorToReport,
                            Exception = errToThrow
                        });
                        return;
                    }
                    else
                    {
                        // Fixed here so the progress text counts only the chapters that need
                        // downloading. For example, with 3 chapters the messages run from (1/3) to
                        // (3/3).
                        _totalChapters = chapters.Count();
                        if (libraryVideo.IsVideoObject)
                        {
                            Logger.Log(null, string.Format("The video has {0} chapters requiring local cache download (Video Title: {1}; Tracking Code: {2})", chapters.Count(), onlineVideo.Title, libraryVideo.TrackingCode), "{EFFFBA94-A6CF-49B5-B2B1-D99EFA84B90C}");
                        }
                        else
                        {
                            Logger.Log(null, string.Format("The audio has {0} chapters requiring local cache download (Audio Title: {1}; Tracking Code: {2})", chapters.Count(), onlineVideo.Title, libraryVideo.TrackingCode), "{917DD16E-93CF-4589-84DC-B39A905A260E}");
                        }
                    }

                    // From here on the state decides the outcome. It stays InProgress only if the
                    // chapter loop ends without a cancel or an abort.
                    _currentState = JobState.InProgress;

                    // IsDownloadRequired stays false when nothing needed downloading. It becomes
                    // true only after a loop that ran to its end in InProgress.
                    var jobCompleteEventArgs = new JobCompletedEventArgs
                    {
                        IsDownloadRequired = false
                    };
                    if (chapters.Count() > 0)
                    {
                        _videoNodeVM.ProgressVisibility = Visibility.Visible;

                        // ConcurrentBag keeps no insertion order, so the chapters are downloaded
                        // in an unspecified order.
                        foreach (var chapter in chapters)
                        {
                            try
                            {
                                // Incremented before any check, so a skipped or cancelled chapter
                                // still advances n in the progress text.
                                _currentProcessingChapter++;
                                // Reads through the locked property, so a Cancelling state set by
                                // another thread is seen before work starts on the next chapter.
                                if (this.CurrentState == JobState.Cancelling) { break; }

                                // Every online chapter has a URL at the chosen resolution, so an
                                // empty result means this local checksum has no online match.
                                var link = GetDownloadLink(chapter.ChapterChecksum, onlineVideo, highestOnlineResolution);
                                if (!string.IsNullOrEmpty(link))
                                {
                                    // Example: checksum abc at MP4_720 gives
                                    // CV_abc_MP4_720.cache.download in the shared temp folder. A
                                    // None resolution already ended the job, so the resolution
                                    // part is never empty here.
                                    var downloadedFileName = string.Format("CV_{0}_MP4_{1}{2}", chapter.ChapterChecksum, ConvertToResolutionValue(highestOnlineResolution), TEMP_DOWNLOAD_EXTENSION);
                                    var filePath = Path.Combine(_downloadTempDirPath, downloadedFileName);
                                    // Cleared before the next pair is created, so Stop cannot
                                    // abort an object left over from the previous chapter.
                                    if (_currentDownloader != null) { _currentDownloader = null; }
                                    if (_currentFileCopier != null) { _currentFileCopier = null; }

                                    // An open file with this name means another job is fetching
                                    // the same chapter. The chapter is skipped before its path is
                                    // recorded, so this job's cleanup leaves that file alone.
                                    if(IsFileInUse(filePath))
                                    {
                                        Logger.Log(null, string.Format("The local cache download for chapter - {0} is skipped as the same chapter file might be downloading in another content title (Content Title: {1}; Tracking Code: {2})", chapter.ChapterChecksum, onlineVideo.Title, libraryVideo.TrackingCode), "{417F945E-C2F2-465A-9552-91B2AFE7B4F0}");
                                        continue;
                                    }

                                    if(tempDownloadedFilePaths != null)
                                    {
                                        tempDownloadedFilePaths.Add(filePath);
                                    }

                                    // The handlers are attached before Execute, so this chapter's
                                    // progress, finish, error and cancel callbacks all reach this
                                    // job.
                                    _currentDownloader = new VideoDownloader(link, filePath);
                                    _currentDownloader.Proxy = _currentProxy;
                                    _currentDownloader.ConnectionTimeout = 300;
                                    _currentDownloader.ProgressChanged += this.VideoDownloader_DownloadProgressChanged;
                                    _currentDownloader.DownloadFinished += this.VideoDownloader_DownloadFinished;
                                    _currentDownloader.DownloadExceptionThrown += this.VideoDownloader_DownloadExceptionThrown;
                                    _currentDownloader.DownloadCancelled += this.VideoDownloader_DownloadCancelled;

                                    // Checked again after setup, so a cancel that arrived in the
                                    // meantime stops the job before any transfer starts.
                                    if (this.CurrentState == JobState.Cancelling) { break; }
                                    // Once Execute returns, the reference is dropped and the state
                                    // is checked for Aborted. The download error, copy error and
                                    // encryption handlers set that state.
                                    _currentDownloader.Execute();
                                    _currentDownloader = null;

                                    if (_currentState == JobState.Aborted) { break; }
                                }
                                else
                                {
                                    // A missing link aborts the whole job rather than skipping the
                                    // chapter, so no completion is reported for a partial set.
                                    _currentState = JobState.Aborted;

                                    var errorToReport = "No download link is available";
                                    var errToThrow = new Exception(string.Format("{3} possibly due to the mismatched chapter checksum between ElvaRia Online and Local ElvaRia Publisher (Local CVDB Chapter Checksum: {0}; Content Title: {1}; Tracking Code: {2})",
                                                                                    chapter.ChapterChecksum,
                                                                                    onlineVideo.Title,
                                                                                    libraryVideo.TrackingCode,
                                                                                    errorToReport));
                                    OnJobAborted(new JobAbortedEventArgs
                                    {
                                        Message = errorToReport,
                                        Exception = errToThrow
                                    });
                                    break;
                                }
                            }
                            catch (ThreadAbortException torEx)
                            {
                                if (this._currentState != JobState.Cancelling && this._currentState != JobState.Cancelled)
                                {
                                    OnJobAborted(new JobAbortedEventArgs
                                    {
                                        Exception = torEx
                                    });
                                }
                            }
                            catch (Exception ex)
                            {
                                // Any other failure on one chapter stops both the loop and the
                                // job. The finally block still removes the temp files.
                                _currentState = JobState.Aborted;
                                OnJobAborted(new JobAbortedEventArgs
                                {
                                    Exception = ex
                                });
                                break;
                            }
                        }

                        // Only InProgress turns into Completed. A Cancelling, Aborted or Cancelled
                        // state left by the loop or the handlers skips completion.
                        if (_currentState == JobState.InProgress)
                        {
                            jobCompleteEventArgs.IsDownloadRequired = true;
                            _currentState = JobState.Completed;
                        }
                    }
                    else
                    {
                        // Nothing needed downloading, so the job completes at once.
                        // Lower-resolution files marked earlier are still deleted below.
                        _currentState = JobState.Completed;
                    }

                    // Cache files are cleaned up only on success, so a failed or cancelled job
                    // keeps any older lower-resolution copy.
                    if(_currentState == JobState.Completed)
                    {
                        // Delete non-highest quality videos
                        foreach (var lcv in cacheVideos.Where(lcf => lcf.CanDelete).Select(lcf => lcf))
                        {
                            try
                            {
                                // A file that cannot be deleted is logged, and the remaining files
                                // are still tried.
                                File.Delete(lcv.ChapterCacheFilePath);
                            }
                            catch (Exception ex)
                            {
                                Logger.Log(ex, null, "{4E0183AE-5A80-445A-8C71-80F0424A8D60}");
                            }
                        }

                        // Complete download job
                        OnDownloadCompleted(jobCompleteEventArgs);
                    }
                    else if (_currentState == JobState.Cancelling)
                    {
                        // Reached when the loop broke on Cancelling. The cancel handlers set
                        // Cancelled and raise their own event, so in that case nothing fires here.
                        OnDownloadCancelled(EventArgs.Empty);
                    }
                }
                else
                {
                    // Covers both a failed metadata request and a title that has no online
                    // chapters.
                    var errorToReport = "Unable to retrieve content details from ElvaRia Online";
                    var errToThrow = new Exception(string.Format("Unable to retrieve content details from ElvaRia Online due to possible network or service outage. Please make sure the proxy settings is valid if any (Tracking Code: {0}).", libraryVideo.TrackingCode));
                    OnJobAborted(new JobAbortedEventArgs
                    {
                        Message = errorToReport,
                        Exception = errToThrow
                    });
                }
            }
            catch (ThreadAbortException torEx)
            {
                // Same rule as the inner handler: an abort caused by a cancel is not reported as a
                // failure.
                if (this._currentState != JobState.Cancelling && this._currentState != JobState.Cancelled)
                {
                    OnJobAborted(new JobAbortedEventArgs
                    {
                        Exception = torEx
                    });
                }
                return;
            }
            catch (Exception ex)
            {
                OnJobAborted(new JobAbortedEventArgs
                {
                    Exception = ex
                });
                return;
            }
            finally
            {
                // Remove temporarily downloaded files
                if (tempDownloadedFilePaths != null)
                {
                    // Only files that still exist and are not open elsewhere are deleted. A file
                    // another process holds is left in place, and failures are logged per file.
                    foreach (var tempPath in tempDownloadedFilePaths)
                    {
                        try
                        {
                            if (File.Exists(tempPath) && !IsFileInUse(tempPath))
                            {
                                File.Delete(tempPath);
                            }
                        }
                        catch (Exception ex)
                        {
                            Logger.Log(ex, null, "{0E380F28-A907-4522-BFF7-B0009EDE75FE}");
                        }
                    }
                }
            }
        }

        private Video GetOnlineVideo(string trackingCode)
        {
            Video onlineVideo = null;
            try
            {
                var apiService = this.GetService<IWebplayerApiClient>();
                if(!string.IsNullOrEmpty(trackingCode) && apiService != null)
                {
                    // WebRequest.DefaultWebProxy is process-wide, so after this call the proxy
                    // applies to every other WebRequest user in the application as well.
                    WebRequest.DefaultWebProxy = _currentProxy;
                    onlineVideo = apiService.GetVideoMetadataByTrackingCode(trackingCode);
                }
                else
                {
                    string errMsg = null;
                    if(string.IsNullOrEmpty(trackingCode))
                    {
                        errMsg = "Invalid tracking code.";
                    }
                    else
                    {
                        errMsg = "Uable to get Webplayer API service.";
                    }
                    Logger.Log(null, errMsg, "{50FA4E4B-BB62-4F02-80A6-1D66039B8F4D}");
                }
            }
            catch(Exception ex)
            {
                Logger.Log(ex, null, "{71C288C4-4845-4A98-BD05-580F30A92BDD}");
            }

            // Returns null on an empty tracking code, a missing API service or any exception, and
            // each of these cases is logged.
            return onlineVideo;
        }

        private IWebProxy GetCurrentProxySettings()
        {
            IWebProxy webProxy = null;
            try
            {
                // The helper is disposed right after the proxy is read. Any failure yields null
                // and is only logged.
                using (var cvNet = new CvNetEx())
                {
                    webProxy = cvNet.GetCurrentProxy();
                }
            }
            catch (Exception ex)
            {
                Logger.Log(ex, null, "{38BC9A5C-2019-421F-86B4-E4F63B63A9E6}");
            }
            return webProxy;
        }

        private DataLocations GetHighestOnlineResolution(Video onlineVideo)
        {
            var resolution = DataLocations.None;
            
            try
            {
                // A level counts only if it is flagged and has a non-empty URL on all chapters,
                // tried from 1080p down. Example: three chapters that all have 720p URLs, one of
                // them lacking 1080p, give MP4_720. If not even 240p covers every chapter, None is
                // returned.
                var totalCount = onlineVideo.Chapters.Count();
                if (onlineVideo.Chapters.Where(c => c.Has1080p && !string.IsNullOrEmpty(c.Url1080p)).Count() == totalCount)
                {
                    resolution = DataLocations.MP4_1080;
                }
                else if (onlineVideo.Chapters.Where(c => c.Has720p && !string.IsNullOrEmpty(c.Url720p)).Count() == totalCount)
                {
                    resolution = DataLocations.MP4_720;
                }
                else if (onlineVideo.Chapters.Where(c => c.Has480p && !string.IsNullOrEmpty(c.Url480p)).Count() == totalCount)
                {
                    resolution = DataLocations.MP4_480;
                }
                else if (onlineVideo.Chapters.Where(c => c.Has360p && !string.IsNullOrEmpty(c.Url360p)).Count() == totalCount)
                {
                    resolution = DataLocations.MP4_360;
                }
                else if (onlineVideo.Chapters.Where(c => c.Has240p && !string.IsNullOrEmpty(c.Url240p)).Count() == totalCount)
                {
                    resolution = DataLocations.MP4_240;
                }
            }
            catch(Exception ex)
            {
                Logger.Log(ex, null, "{5E3354E0-9302-4D0C-87E3-EFE53D2DE953}");
            }

            return resolution;
        }

        private IEnumerable<LocalCacheVideo> GetLocalCacheFiles(Video onlineVideo)
        {
            ConcurrentBag<LocalCacheVideo> cacheVideos = null;

            try
            {
                cacheVideos = new ConcurrentBag<LocalCacheVideo>();
                // Scans the cache once per online chapter checksum, in parallel. An exception in
                // any callback surfaces as an AggregateException, which the catch turns into null.
                Parallel.ForEach(onlineVideo.Chapters, c =>
                {
                    // A checksum can have files in several resolutions, and each file becomes its
                    // own entry.
                    var cvfs = CacheFileUtility.EnumerateLocalCacheVideoFiles(LocalCacheDataRootPath, c.CheckSum);
                    if (cvfs != null && cvfs.Count() > 0)
                    {
                        foreach (var cvf in cvfs)
                        {
                            var lcvf = new LocalCacheVideo
                            {
                                ChapterChecksum = c.CheckSum,
                                ChapterCacheFilePath = cvf,
                                ChapterResolution = ConvertToDataLocation(CacheFileUtility.ParseLocalCacheFileResolution(cvf)),
                                CanDelete = false
                            };
                            cacheVideos.Add(lcvf);
                        }
                    }

                });
            }
            catch (Exception ex)
            {
                cacheVideos = null;
                Logger.Log(ex, null, "{036A03FB-1ABB-47C0-A0C9-E208358DC00B}");
            }

            return cacheVideos;
        }

        /// <summary>
        /// An unknown string, null included, falls through to None with a log entry.
        /// </summary>
        private DataLocations ConvertToDataLocation(string resolution)
        {
            var location = DataLocations.None;
            switch (resolution)
            {
                case "240":
                    location = DataLocations.MP4_240;
                    break;
                case "360":
                    location = DataLocations.MP4_360;
                    break;
                case "480":
                    location = DataLocations.MP4_480;
                    break;
                case "720":
                    location = DataLocations.MP4_720;
                    break;
                case "1080":
                    location = DataLocations.MP4_1080;
                    break;
                default:
                    Logger.Log(null, string.Format("The given resolution cannot be recognized: {0}", resolution), "{A54ED29D-0767-4269-AA09-C0797504C4BA}");
                    break;
            }

            return location;
        }

        /// <summary>
        /// The inverse of ConvertToDataLocation. None or any other value gives an empty string.
        /// </summary>
        private string ConvertToResolutionValue(DataLocations location)
        {
            var res = "";
            switch (location)
            {
                case DataLocations.MP4_240:
                    res = "240";
                    break;
                case DataLocations.MP4_360:
                    res = "360";
                    break;
                case DataLocations.MP4_480:
                    res = "480";
                    break;
                case DataLocations.MP4_720:
                    res = "720";
                    break;
                case DataLocations.MP4_1080:
                    res = "1080";
                    break;
                default:
                    Logger.Log(null, string.Format("The given data location cannot be recognized: {0}", location), "{F419F907-785F-44D2-98D8-200660878831}");
                    break;
            }

            return res;
        }

        /// <summary>
        /// Returns the library chapters that have no cache file at or above
        /// highestOnlineResolution. It compares DataLocations values with &gt;= and &lt;, so it
        /// relies on higher resolutions having larger enum values. Example with MP4_720: a chapter
        /// cached at 480 and 720 is not returned, and its 480 file is marked CanDelete. A chapter
        /// cached only at 480 is returned, and that file is marked as well.
        /// </summary>
        private IEnumerable<LibraryChapter> GetDownloadRequiredChapters(IEnumerable<LocalCacheVideo> cacheVideos, DataLocations highestOnlineResolution)
        {
            ConcurrentBag<LibraryChapter> chapters = null;
            try
            {
                // Uses the local library chapter list, so a checksum that exists only online is
                // never downloaded.
                var lv = (LibraryVideo)_videoNodeVM.LibraryTreeNodeBaseData;
                chapters = new ConcurrentBag<LibraryChapter>();
                // Any exception inside the callbacks reaches the catch as an AggregateException
                // and yields null, which aborts the job.
                Parallel.ForEach(lv.LibraryChapters, c => 
                {
                    // Checksums are compared case-insensitively. A chapter with no cache file at
                    // all must be downloaded.
                    if (!cacheVideos.Where(cv => string.Compare(cv.ChapterChecksum, c.ChapterChecksum, true) == 0).Any())
                    {
                        chapters.Add(c);
                    }
                    else
                    {
                        if (!cacheVideos.Where(cv => string.Compare(cv.ChapterChecksum, c.ChapterChecksum, true) == 0 && cv.ChapterResolution >= highestOnlineResolution).Any())
                        {
                            chapters.Add(c);
                        }

                        // Delete non-highest quality videos
                        var resLower = cacheVideos.Where(cv => string.Compare(cv.ChapterChecksum, c.ChapterChecksum, true) == 0)
                                                  .Select(cv => cv);
                        // CanDelete is only a mark here. The files are deleted in DoDownloadWork,
                        // and only after the job completes.
                        foreach(var rl in resLower)
                        {
                            if(rl.ChapterResolution < highestOnlineResolution)
                            {
                                rl.CanDelete = true;
                            }
                        }
                    }

                });
            }
            catch (Exception ex)
            {
                chapters = null;
                Logger.Log(ex, null, "{3B37613C-6048-49B4-9037-058B984D6FC5}");
            }

            return chapters;
        }

        /// <summary>
        /// Picks the URL of the first online chapter whose checksum matches case-insensitively.
        /// Returns null when nothing matches, when the resolution is None or when the lookup
        /// throws.
        /// </summary>
        private string GetDownloadLink(string checksum, Video onlineVideo, DataLocations requiredResolution)
        {
            string link = null;
            try
            {
                switch (requiredResolution)
                {
                    case DataLocations.MP4_240:
                        link = onlineVideo.Chapters.Where(c => string.Compare(c.CheckSum, checksum, true) == 0)
                                       .Select(c => c.Url240p)
                                       .FirstOrDefault();
                        break;
                    case DataLocations.MP4_360:
                        link = onlineVideo.Chapters.Where(c => string.Compare(c.CheckSum, checksum, true) == 0)
                                       .Select(c => c.Url360p)
                                       .FirstOrDefault();
                        break;
                    case DataLocations.MP4_480:
                        link = onlineVideo.Chapters.Where(c => string.Compare(c.CheckSum, checksum, true) == 0)
                                       .Select(c => c.Url480p)
                                       .FirstOrDefault();
                        break;
                    case DataLocations.MP4_720:
                        link = onlineVideo.Chapters.Where(c => string.Compare(c.CheckSum, checksum, true) == 0)
                                       .Select(c => c.Url720p)
                                       .FirstOrDefault();
                        break;
                    case DataLocations.MP4_1080:
                        link = onlineVideo.Chapters.Where(c => string.Compare(c.CheckSum, checksum, true) == 0)
                                       .Select(c => c.Url1080p)
                                       .FirstOrDefault();
                        break;
                    default:
                        Logger.Log(null, string.Format("Unrecognized resolution: {0}", requiredResolution), "{7838C5FD-E41D-41A8-9349-F10B6513FB8C}");
                        break;
                }
            }
            catch (Exception ex)
            {
                Logger.Log(ex, null, "{A227D82E-83B9-4D30-B10B-7EA32CE48418}");
            }

            return link;
        }

        private string GetCacheDownloadRootTempDirPath()
        {
            // Same path as DeleteTempCacheDownloadDirectory. CreateDirectory also creates any
            // missing parent folders.
            var tempPath = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), TEMP_DOWNLOAD_DIR_PATH);
            if (!Directory.Exists(tempPath))
            {
                Directory.CreateDirectory(tempPath);
            }
            return tempPath;
        }

        private string GetLocalCacheDirPath()
        {
            // Resolved from LocalCacheDataRootPath on every call and created when missing, so a
            // cache folder removed during the job is recreated for the next copy.
            var cachePath = FilePathFinder.GetCachedFileDirPath(LocalCacheDataRootPath);
            if (!Directory.Exists(cachePath))
            {
                Directory.CreateDirectory(cachePath);
            }
            return cachePath;
        }

        /// <summary>
        /// Probes by opening the file with read-write access, and an IOException such as a sharing
        /// violation counts as in use. A missing file or empty path counts as not in use. Other
        /// exceptions, such as UnauthorizedAccessException, propagate to the caller.
        /// </summary>
        private bool IsFileInUse(string filePath)
        {
            try
            {
                if(!string.IsNullOrEmpty(filePath) && File.Exists(filePath))
                {
                    using (var video = new FileStream(filePath, FileMode.Open)) { }
                }
                return false;
            }
            catch (IOException)
            {
                return true;
            }
        }
        #endregion

        #region VideoDownloader event handlers
        private void VideoDownloader_DownloadProgressChanged(object sender, DownloadProgressChangedEventArgs e)
        {
            // Shows the percentage with the chapter position. For example, chapter 2 of 3 at 40
            // percent gives "Downloading (2/3) 40%".
            _videoNodeVM.Progress = e.ProgressPercentage;
            _videoNodeVM.Message = string.Format("Downloading ({1}/{2}) {0}%", e.ProgressPercentage, _currentProcessingChapter, _totalChapters);
        }

        private void VideoDownloader_DownloadFinished(object sender, EventArgs e)
        {
            try
            {
                var downloadedPath = ((VideoDownloader)sender).SavePath;
                // Example: a downloaded CV_abc_MP4_720.cache.download becomes CV_abc_MP4_720.cache
                // inside the local cache folder.
                var cacheFilePath = Path.Combine(GetLocalCacheDirPath(), Path.GetFileNameWithoutExtension(downloadedPath));
                // An existing cache file is kept and nothing is copied. The temp file then stays
                // until the finally block of DoDownloadWork removes it.
                if(File.Exists(cacheFilePath))
                {
                    Logger.Log(null, string.Format("The file has already existed in the local cache repository: {0}", cacheFilePath), "{CC9F3BA7-C42A-45DF-A4D7-A814534ABEA3}");
                    return;
                }

                // Kept in the field so Stop can abort the copy, and cleared once ExecuteFileCopy
                // returns.
                _currentFileCopier = new FileCopierAsync(downloadedPath, cacheFilePath);
                _currentFileCopier.ProgressChanged += this.FileCopierAsync_CopyProgressChanged;
                _currentFileCopier.FileCopyErrorOccurred += this.FileCopierAsync_FileCopyErrorOccurred;
                _currentFileCopier.FileCopyFinished += this.FileCopierAsync_FileCopyFinished;
                _currentFileCopier.FileCopyCancelled += this.FileCopierAsync_FileCopyCancelled;
                _currentFileCopier.ExecuteFileCopy();
                _currentFileCopier = null;
            }
            catch (ThreadAbortException)
            {
                // Rethrown so a thread abort reaches the worker's own handlers instead of being
                // reported as a copy error.
                throw;
            }
            catch (Exception ex)
            {
                Logger.Log(ex, null, "{10492456-E928-4ADE-8CB2-7F825CF3B037}");
                // Guarded so a job that is already aborted is not reported again from here.
                if (_currentState != JobState.Aborted)
                {
                    _currentState = JobState.Aborted;
                    OnJobAborted(new JobAbortedEventArgs
                        {
                            Message = "File copy error",
                            Exception = ex
                        });
                }
            }
        }

        private void VideoDownloader_DownloadExceptionThrown(object sender, AsyncCompletedEventArgs e)
        {
            // Setting Aborted makes the chapter loop stop when Execute returns.
            _currentState = JobState.Aborted;
            _currentDownloader = null;
            OnJobAborted(new JobAbortedEventArgs
                {
                    Message = "Download error",
                    Exception = e.Error
                });
        }

        private void VideoDownloader_DownloadCancelled(object sender, EventArgs e)
        {
            try
            {
                // Only this chapter's temp file is deleted. The shared folder and other files
                // remain.
                var tempFilePath = ((VideoDownloader)sender).SavePath;
                if(File.Exists(tempFilePath))
                {
                    File.Delete(tempFilePath);
                }
            }
            catch(Exception ex)
            {
                Logger.Log(ex, null, "{E1D85DC7-0A01-4163-855D-D7170B292A34}");
            }
            finally
            {
                if(_downloadThread != null)
                {
                    // Aborting the worker thread ends the chapter loop. Its finally block still
                    // runs and removes the remaining temp files.
                    _downloadThread.Abort();
                    _downloadThread = null;
                }
                // DownloadCancelled is raised here, not in DoDownloadWork, which fires it only for
                // a Cancelling state.
                _currentState = JobState.Cancelled;
                OnDownloadCancelled(EventArgs.Empty);
            }
        }
        #endregion

        #region FileCopier event handlers
        private void FileCopierAsync_CopyProgressChanged(object sender, FileCopyProgressChangedEventArgs e)
        {
            // Reuses the same progress fields as the download, so the bar starts again for the
            // copy of the same chapter.
            _videoNodeVM.Progress = e.ProgressPercentage;
            _videoNodeVM.Message = string.Format("Copying ({1}/{2}) {0}%", e.ProgressPercentage, _currentProcessingChapter, _totalChapters);
        }

        private void FileCopierAsync_FileCopyErrorOccurred(object sender, FileCopyErrorArgs e)
        {
            // Marks the job aborted so the chapter loop stops after the current step. The copy's
            // destination file is not removed here.
            _currentState = JobState.Aborted;
            OnJobAborted(new JobAbortedEventArgs
                {
                    Message = "File copy error",
                    Exception = e.Error
                });
        }

        /// <summary>
        /// Runs after a successful copy. The destination file is passed to CvCrypto for encryption,
        /// and the downloaded temp file is deleted whatever the outcome.
        /// </summary>
        private void FileCopierAsync_FileCopyFinished(object sender, EventArgs e)
        {
            var fileCopier = (FileCopierAsync)sender;
            try
            {
                var videoChaptPath = fileCopier.DestionFilePath;
                if(File.Exists(videoChaptPath))
                {
                    using(var cvCrypto = new CvCrypto())
                    {
                        // Encrypt downloaded file to local cache repository
                        cvCrypto.EncryptFile(videoChaptPath);
                    }
                }
                else
                {
                    // A missing destination is only logged, and the job moves on to the next
                    // chapter.
                    Logger.Log(null, string.Format("Unable to locate the file in local cache repository: {0}", videoChaptPath), "{263EA80A-A5E3-4495-8291-F373973E25C0}");
                }
            }
            catch (Exception ex)
            {
                Logger.Log(ex, null, "{3140CDD2-AE3B-44EC-B1F0-967C2007412C}");
                // Remove the cache file that could not be encrypted
                try
                {
                    File.Delete(fileCopier.DestionFilePath);
                }
                catch (Exception delEx)
                {
                    Logger.Log(delEx, null, "{3140CDD2-AE3B-44EC-B1F0-967C2007412C}");
                }
                // The job is aborted after the unencrypted file has been removed, so the loop
                // stops at its next Aborted check.
                _currentState = JobState.Aborted;
                OnJobAborted(new JobAbortedEventArgs
                    {
                        Message = "File encryption error",
                        Exception = ex
                    });
            }
            finally
            {
                // Deleting the temporarily downloaded file
                try
                {
                    // Runs whether or not encryption succeeded, and a failed delete is only
                    // logged.
                    File.Delete(fileCopier.SourceFilePath);
                }
                catch(Exception ex)
                {
                    Logger.Log(ex, "Failed to delete the downloaded file", "{C375940D-6A62-4269-AD8E-EED3558ADB10}");
                }
            }
        }

        /// <summary>
        /// Mirrors VideoDownloader_DownloadCancelled, but deletes the copy's source, which is the
        /// downloaded temp file.
        /// </summary>
        private void FileCopierAsync_FileCopyCancelled(object sender, EventArgs e)
        {
            try
            {
                var tempFilePath = ((FileCopierAsync)sender).SourceFilePath;
                if (File.Exists(tempFilePath))
                {
                    File.Delete(tempFilePath);
                }
            }
            catch (Exception ex)
            {
                Logger.Log(ex, null, "{F51EDB8B-47CC-43F7-BDB0-D45B7DD41EB8}");
            }
            finally
            {
                if(_downloadThread != null)
                {
                    // Same ending as the download cancel: the worker thread is aborted, the state
                    // becomes Cancelled and DownloadCancelled is raised here.
                    _downloadThread.Abort();
                    _downloadThread = null;
                }
                _currentState = JobState.Cancelled;
                OnDownloadCancelled(EventArgs.Empty);
            }
        }
        #endregion
    }
}
