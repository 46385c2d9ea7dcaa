/*
 * Finds synchronised library videos that have not been uploaded and generates their ElvaRia Online
 * links, retrying failed attempts with a pause between them. Run calls AnalyzeLicensedVideos
 * first, which fills the shared _emptyLinkVideoList and may ask a ProcedureAborting subscriber
 * whether to go on; GenerateVideoLinks then walks that list. Each video is re-synced through
 * RecordSyncManager before HomeLinkGenerator makes its links. An exception during a video's
 * attempt counts against a per-video retry limit and against a run of consecutive failures.
 * Reaching the consecutive-failure limit throws, which Run reports as an abort.
 */
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Forms.Controller.Database;
using ElvaRia.Upload.Forms.Interface;
using ElvaRia.Upload.Forms.Models;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;
using System;
using System.Collections.Generic;
using System.Threading;

namespace ElvaRia.Upload.Forms.Controller
{
    internal class ElvaRiaContentSyncController : ProcedureControllerBase
    {
        #region Constructors

        // If a link cannot be generated, it will retry up to three times and wait 6 seconds before each subsequent attempt.
        private const int MaxLinkGenerationRetry = 3;
        /// <summary>
        /// Counted across videos, and reset by any attempt that returns, even one that produced no
        /// links: with three tries per video, three videos in a row that each throw three times
        /// reach 9 and stop the run.
        /// </summary>
        private const int MaxLinkGenerationRetrySuccessive = 9; // after this number of failures, it will throws an exception.
        /// <summary>
        /// Slept before each retry of a video but not before its first attempt, so a video that
        /// throws three times waits 12 seconds in total.
        /// </summary>
        private const int LinkGenerationRetryInterval = 6000; // milliseconds
        /// <summary>
        /// Set once the user has agreed to generate links; while it is true, AnalyzeLicensedVideos
        /// no longer raises ProcedureAborting for this instance.
        /// </summary>
        private bool allowGenerateLinks = false;
        private System.ComponentModel.IContainer components;

        /// <summary>
        /// Rebuilt on every AnalyzeLicensedVideos call and read by GenerateVideoLinks, so the two
        /// have to run in that order.
        /// </summary>
        private readonly List<VideoInfo> _emptyLinkVideoList = new List<VideoInfo>();

        #endregion


        /// <summary>
        /// Raised to ask whether to generate missing links; a handler declines by setting
        /// Cancelled, and with no subscriber the run goes ahead.
        /// </summary>
        public event EventHandler<ProcedureAbortingEventArgs> ProcedureAborting;


        /// <summary>
        /// Raises the <see cref="ProcedureAborting"/> event.
        /// </summary>
        /// <param name="e">The <see cref="ProcedureAbortingEventArgs"/> instance containing the event data.</param>
        protected virtual void OnProcedureAborting(ProcedureAbortingEventArgs e)
        {
            if (this.ProcedureAborting != null)
            {
                this.ProcedureAborting(this, e);
            }
        }

        public ElvaRiaContentSyncController(IServiceProvider parentProvider) : base(parentProvider) { }


        #region ProcedureControllerBase implementations

        /// <summary>
        /// The list is prepared before any link is generated; if the prompt is declined, the
        /// OperationCanceledException raised there ends the run in the general catch below as an
        /// abort.
        /// </summary>
        protected override void Run()
        {
            try
            {
                IProgressDisplayer progress = this.GetService<ITransitStatusDisplayer>();

                base.Result.Reset(); // make sure that the caller can distinguish between successful or externally forced a abort.

                this.OnProcedureStarted(EventArgs.Empty);

                progress.Progress = 0;

                #region 1. generate links between ElvaRia Online videos with the local library contents.

                this.AnalyzeLicensedVideos();
                this.GenerateVideoLinks();

                #endregion

                progress.Progress = 100;

                base.Result.Successful = true;

                this.OnProcedureFinished(EventArgs.Empty);
            }
            catch (System.Threading.ThreadAbortException)
            {
                // Rethrown as-is, so a thread abort is not reported through OnProcedureAborted.
                throw;
            }
            catch (Exception ex)
            {
                // Handles both a declined prompt and the consecutive-failure exception;
                // Result.Successful keeps the value Reset gave it.
                this.OnProcedureAborted(new CvEventArgs { Exception = ex });
            }
        } // Run ()

        #endregion // ProcedureControllerBase implementations


        #region Database communication

        private void AnalyzeLicensedVideos()
        {
            var status = this.GetService<ITransitStatusDisplayer>();

            using (var crs = new LibraryCollectionReader())
            {
                status.Message = "Searching for all ElvaRia videos...";
                List<VideoInfo> list = crs.GetVideoList(true);

                _emptyLinkVideoList.Clear();
                for (int i = 0; i < list.Count; i++)
                {
                    VideoInfo vif = list[i];
                    if (vif.Synchronized && vif.Uploaded == false)
                    { // if it is synchronized and not uploaded, we need to get the links.
                        _emptyLinkVideoList.Add(vif);
                    }
                }

                // The prompt appears only when some video needs links and consent has not yet been
                // given; if no video is pending, the prompt is skipped.
                if (this.allowGenerateLinks == false && list.Count > 0 && _emptyLinkVideoList.Count > 0)
                {
                    string message = "ElvaRia Publisher has detected that there are ElvaRia videos in your library without a ElvaRia Online URL. Do you want to generate them now?";
                    var e = new ProcedureAbortingEventArgs { Message = message, Cancelled = false };
                    this.OnProcedureAborting(e);
                    // Throwing here leaves the list filled but skips link generation, because the
                    // exception goes straight to Run's catch.
                    if (e.Cancelled)
                        throw new OperationCanceledException();
                    this.allowGenerateLinks = true;
                }

                status.Message = "ElvaRia video list prepared.";
            }

        } // AnalyzeLicensedVideos ()


        /// <summary>
        /// Synchronises the video record and generates its links.
        /// </summary>
        /// <param name="videoInfo">The video to generate links for.</param>
        /// <returns>True if the links are generated.</returns>
        private bool GenerateVideoLinks(VideoInfo videoInfo)
        {
            IDisplayer status = this.GetService<ITransitStatusDisplayer>();
            string binaryPath = CvState.BinaryDataDirPath;
            string programDbPath = CvState.DatabaseFilePath;
            string cachePath = CvState.CacheDataDirPath;
            int videoId = videoInfo.ID;
            string videoTitle = videoInfo.Title;

            bool generated = false;

            status.Message = string.Format("Get missing info for {0}...", videoTitle);

            /* The existing content might have been modified in other cloned version of ElvaRia Publisher.
             * consequently, the record is synchronised before the links are generated.
            */
            RecordSyncManager writer = this.GetService<RecordSyncManager>();
            // The package is disposed before link generation starts, and exceptions from reading
            // or syncing are not caught in this method, so they reach the retry handling in the
            // caller.
            using (ClkPackage package = new ClkPackage())
            {
                package.ReadLibraryRecord(false, videoId, programDbPath, binaryPath, cachePath);
                writer.SyncRecord(package, false);
            }

            using (var gen = new HomeLinkGenerator(this))
            {
                status.Message = string.Format("Generating links for {0}...", videoInfo.Title);

                try
                {
                    // Only a LibraryRecordException is absorbed here; it leaves generated false,
                    // so the caller counts a plain failure with no retry, while other exceptions
                    // propagate and lead to a retry.
                    generated = gen.GenerateLinks(videoId);
                }
                catch (LibraryRecordException ex)
                {
                    LoggerManager<CvLogger>.RecordMessage(
                        ex,
                        string.Format("Failed to retrieve a link for video '{0}'", videoInfo.Title),
                        "{5BFEF222-9261-4AD8-B56A-1D6E70BEB09C}");
                }
            }

            if (generated)
            {
                status.Message = string.Format("{0} link generated.", videoTitle);
            }
            else
            {
                status.Message = string.Format("Could not generate link for {0}.", videoTitle);
            }

            return generated;
        } // GenerateVideoLinks (VideoInfo)


        private void GenerateVideoLinks()
        {
            ITransitStatusDisplayer status = this.GetService<ITransitStatusDisplayer>();
            status.Message = string.Format("Generating links for library contents... ({0} in total)", _emptyLinkVideoList.Count);
            status.Progress = 0;
            int successCount = 0;
            int successiveFails = 0;
            Dictionary<int, int> retryCountTable = new Dictionary<int, int>();

            // i advances only after an attempt that returns or once a video has used up its
            // retries; after a thrown attempt it stays put, so the same video is tried again.
            for (int i = 0; i < _emptyLinkVideoList.Count; )
            {
                int retryCount = 0; // for each video.
                VideoInfo videoInfo = _emptyLinkVideoList[i];

                try
                {
                    // Retry counts are kept per video id so a repeated attempt resumes from the
                    // stored count rather than the 0 set above.
                    if (retryCountTable.ContainsKey(videoInfo.ID))
                    {
                        retryCount = retryCountTable[videoInfo.ID];
                    }
                    else
                    {
                        retryCountTable.Add(videoInfo.ID, 0);
                    }

                    if (retryCount > 0)
                    {
                        status.Message = string.Format("Generating links for {0}... ({1}/{2}, retry: {3})",
                            videoInfo.Title, (i + 1), _emptyLinkVideoList.Count, retryCount);
                        System.Threading.Thread.Sleep(LinkGenerationRetryInterval);
                    }
                    else
                    {
                        status.Message = string.Format("Generating links for {0}... ({1}/{2})",
                            videoInfo.Title, (i + 1), _emptyLinkVideoList.Count);
                    }

                    if (GenerateVideoLinks(videoInfo))
                    {
                        status.Message = string.Format("Links generated for {0}... ({1}/{2})",
                            videoInfo.Title, (i + 1), _emptyLinkVideoList.Count);
                        ++successCount;
                    }
                    else
                    {
                        status.Message = string.Format("Unable to generate link for {0}... ({1}/{2})",
                            videoInfo.Title, (i + 1), _emptyLinkVideoList.Count);
                    }

                    ++i;
                    // Any attempt that returns breaks the chain of consecutive failures.
                    successiveFails = 0;
                }
                catch (ThreadAbortException)
                {
                    throw;
                }
                catch (OperationCanceledException)
                {
                    throw;
                }
                catch (Exception ex) // assume it is timeout
                {
                    // Every exception other than the two rethrown above is logged and treated as a
                    // retryable failure.
                    LoggerManager<CvLogger>.RecordMessage(ex, null, "{DADCE4FE-043C-4DD3-B5BB-D562528115C7}");

                    retryCount++;
                    retryCountTable[videoInfo.ID] = retryCount;

                    // With MaxLinkGenerationRetry at 3, the third thrown attempt moves on to the
                    // next video, and the skipped video is not counted as a success.
                    if (retryCount >= MaxLinkGenerationRetry) // skip one.
                    {
                        ++i;
                    }

                    ++successiveFails;
                }

                status.Progress = (i + 1) * 100d / _emptyLinkVideoList.Count;

                if (successiveFails >= MaxLinkGenerationRetrySuccessive)
                {
                    throw new Exception("There was a problem connecting to the server, please try this operation again.");
                }
            } // for

            // An empty list makes both counts 0, so the "all" message is shown; 5 pending videos
            // with 3 successes report "(2 missing)".
            if (successCount == _emptyLinkVideoList.Count)
            {
                status.Message = "ElvaRia Online links have been generated for all synchronised content.";
            }
            else
            {
                status.Message = string.Format("ElvaRia Online links have been generated for synchronised contents ({0} missing).", _emptyLinkVideoList.Count - successCount);
            }
        } // GenerateVideoLinks ()

        #endregion


        #region Dispose

        /// <summary>
        /// Disposes the designer container only when called from Dispose() and only if it was
        /// created, then lets the base class release its own resources.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #endregion


        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
        }

        #endregion
    } // ElvaRiaContentSyncController
} // ElvaRia.Upload.Forms.Controller
