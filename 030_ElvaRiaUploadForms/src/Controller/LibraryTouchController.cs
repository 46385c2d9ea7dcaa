/*
 * Synchronises the local library's video-to-category assignments with ElvaRia Online on a
 * background thread, reporting message and percentage progress through the ITransitStatusDisplayer
 * service. Run first gets the server's current time, then reads categories, synchronisable video
 * ids and the video-to-category map from LibraryCollectionReader. Videos with a category are sent
 * in batches through the CvHomeAdmin web service. It finishes by asking the server to delete
 * videos dated before that captured time. Any exception ends the procedure through the aborted
 * event, not the finished one.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller;
using ElvaRia.Upload.Components.au.com.elvaria.home;
using ElvaRia.Upload.Forms.Controller.Database;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Forms.Interface;
using ElvaRia.Upload.Components.Net;
using ElvaRiaPackageUtil;
using ElvaRia.Upload.Forms.Models;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Forms.Controller
{
    /// <summary>
    /// Needs a RecordSyncManager in its service chain, because Run maps each local video id to the
    /// Guid the server knows it by.
    /// </summary>
    class LibraryTouchController : ProcedureControllerBase
    {
        /// <summary>
        /// Number of categorised videos gathered before one batch is sent to the server.
        /// </summary>
        private const int UpdateFrequency = 100;
        private IContainer components = null;

        public LibraryTouchController(IServiceProvider parentProvider)
            : base(parentProvider)
        {
            // Checking here makes a missing service fail at construction on the caller's thread,
            // instead of later inside the background Run.
            if (this.GetService<RecordSyncManager>() == null) { throw new Exception("no record sync service is provided."); }
        }

        /// <summary>
        /// Runs on the worker thread created by Start, so displayer updates and the started,
        /// finished and aborted events all happen on that thread.
        /// </summary>
        protected override void Run()
        {
            ITransitStatusDisplayer displayer = this.GetService<ITransitStatusDisplayer>();

            try
            {
                base.OnProcedureStarted(new EventArgs());

                // Result.Successful is set to true only after every batch and the final deletion
                // call return without throwing.
                this.Result.Reset();

                displayer.Message = "Collecting ElvaRia Publisher data...";
                displayer.Progress = 0;

                var recSync = this.GetService<RecordSyncManager>();

                using (var reader = new LibraryCollectionReader())
                {
                    displayer.Message = "Collecting library category data...";
                    Dictionary<int, CvCategory> libCatList = reader.GetLibraryCategoryList<CvCategory>();

                    displayer.Message = "Collecting library content data...";
                    List<int> videoIds = reader.GetSyncVideoList();
                    int idlen = videoIds.Count;

                    displayer.Message = "Analysing category and video relation...";
                    Dictionary<int, int> videoCatList = reader.GetVideoCategoryList();

                    var videoGuidCategoryList = new Dictionary<Guid, CvCategory>();

                    displayer.Message = "Begin sending library data to ElvaRia Online...";
                    // The cutoff comes from the server's own clock and is taken before any batch
                    // is sent, so the deletion in EndTouch uses the server's notion of time.
                    var beginTime = BeginTouch();

                    for (int i = 0; i < videoIds.Count; i++)
                    {
                        int videoId = 0;
                        int catId = 0;
                        Guid videoGuid = Guid.Empty;
                        CvCategory cat = null;

                        displayer.Message = String.Format("Packing up data... ({0}/{1})", i + 1, idlen);

                        videoId = videoIds[i];
                        // Ids of zero or less keep Guid.Empty. Ids missing from the category map
                        // fall back to category id 0, which is only used if the category list
                        // contains a key 0.
                        if (videoId > 0) { videoGuid = recSync.GetVideoGuid(videoId); }
                        if (videoCatList.ContainsKey(videoId)) { catId = videoCatList[videoId]; }
                        if (libCatList.ContainsKey(catId)) { cat = libCatList[catId]; }

                        // Videos with no resolvable category are skipped. Dictionary.Add throws if
                        // the same Guid comes up twice in one batch, which aborts the whole
                        // procedure.
                        if (cat != null)
                        {
                            videoGuidCategoryList.Add(videoGuid, cat);
                        }

                        // With 250 categorised videos, batches go out when the count reaches 100
                        // and again at 200, and the last 50 go out on the final index. A count of
                        // 0 also satisfies the modulo test, so the check below stops empty sends.
                        if (videoGuidCategoryList.Count % UpdateFrequency == 0 || i == videoIds.Count - 1)
                        {
                            if (videoGuidCategoryList.Count > 0)
                            {
                                displayer.Message = String.Format("Sending library data to ElvaRia Online: {0}/{1}", i + 1, idlen);

                                // A false result from the server counts as a failure and aborts
                                // the procedure, so EndTouch's deletion never runs after an
                                // unstarted batch.
                                if (!this.TouchRecords(videoGuidCategoryList)) { throw new Exception("the library update batch was not started."); }
                                videoGuidCategoryList.Clear();
                            }
                        }

                        // For example, i = 49 with 200 ids gives 25. An empty id list never enters
                        // the loop, so there is no division by zero here.
                        displayer.Progress = ((i + 1) * 100.0) / idlen;
                    }

                    displayer.Message = "Finalising data sending procedure...";
                    this.EndTouch(beginTime);
                }

                displayer.Progress = 100;
                displayer.Message = "Your ElvaRia Library has been synchronised.";

                this.Result.Successful = true;
                base.OnProcedureFinished(new EventArgs());
            }
            catch (Exception ex)
            {
                // The exception travels to subscribers inside CvEventArgs.
                base.OnProcedureAborted(new CvEventArgs()
                {
                    Exception = ex
                });
            }
        }

        /// <summary>
        /// Uses the home user's proxy settings, like every web-service call in this class.
        /// </summary>
        private DateTime BeginTouch()
        {
            using (var wsHomeAdmin = new CvHomeAdmin())
            {
                wsHomeAdmin.Proxy = CvState.HomeUser.Proxy;
                return wsHomeAdmin.FullReSync_GetServerCurrentTime();
            }
        }

        /// <summary>
        /// Converts one batch into VideoProxyForFullUpdate records. Each record carries the
        /// category path, the local category id and the video Guid in the checksum field. Returns
        /// whether the server reported that it started processing the batch.
        /// </summary>
        private bool TouchRecords(Dictionary<Guid, CvCategory> videoGuidCategoryList)
        {
            if (videoGuidCategoryList.Count == 0) { return true; }

            var lst = new List<VideoProxyForFullUpdate>();

            foreach (KeyValuePair<Guid, CvCategory> pair in videoGuidCategoryList)
            {
                Guid vodGuid = pair.Key;
                var cat = pair.Value;

                string catPath = CategorySyncManager.GetCategoryPath(cat);

                var video = new VideoProxyForFullUpdate()
                {
                    CategoryDescription = catPath,
                    LocalCategoryId = cat.ID,
                    VideoChecksum = vodGuid
                };

                lst.Add(video);
            }

            var arrvideo = lst.ToArray();
            bool thdStarted = false;

            using (var wsHomeAdmin = new CvHomeAdmin())
            {
                wsHomeAdmin.Proxy = CvState.HomeUser.Proxy;
                try
                {
                    // On a WebException the same call is made exactly once more. A second failure
                    // propagates to Run and aborts the procedure.
                    thdStarted = wsHomeAdmin.FullReSync_GetSendCategoryStructureUpdateInThread(CvState.HomeUser.UserName, CvState.HomeUser.Password, arrvideo);
                }
                catch (System.Net.WebException)
                {
                    CvLogger.RecordMessage(null, "There is network error while synchronising the library to ElvaRia Online. Attempting to try again...", "{47DC2A06-8AC6-4CD2-A2E5-8787652E95FB}");
                    thdStarted = wsHomeAdmin.FullReSync_GetSendCategoryStructureUpdateInThread(CvState.HomeUser.UserName, CvState.HomeUser.Password, arrvideo);
                }
            }

            return thdStarted;
        }

        /// <summary>
        /// Sends the home user's credentials and the server time captured in BeginTouch, and
        /// returns the server's boolean reply.
        /// </summary>
        private bool EndTouch(DateTime beginTime)
        {
            using (var wsHomeAdmin = new CvHomeAdmin())
            {
                wsHomeAdmin.Proxy = CvState.HomeUser.Proxy;
                return wsHomeAdmin.FullReSync_DeleteVideosPriorToDate(CvState.HomeUser.UserName, CvState.HomeUser.Password, beginTime);
            }
        }

        /// <summary>
        /// Disposes the component container first, then lets the base class abort the worker
        /// thread.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                this.components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Windows Component Designer generated code

        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
        }

        #endregion
    }
}
