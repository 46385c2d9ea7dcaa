/*
 * Runs one asset download as a thread-pool process task, then provides helpers that subclasses use
 * while downloading. BeginProcessTask checks the record and binary path, then asks the subclass
 * for a name and a target folder. It then calls DownloadContent and then InstallContent, checking
 * the shared _stopping flag between steps. Progress, message and status written through the
 * IDisplayer members are copied into CurrentProgress, which the rest of the process reads. The
 * helpers pick a video resolution that every chapter supports, turn region-specific rating and
 * audience ids into publisher values, and turn exceptions into user messages.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using ElvaRia.Components.CommonFolder;
using ElvaRia.Library.Api.Client;
using ElvaRia.Library.Api.Client.Models;
using ElvaRia.Library.DownloadService.Host.Properties;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Net.Download;
using IDisplayer = ElvaRia.Components.CommonFolder.IDisplayer;

namespace ElvaRia.Library.DownloadService.Host.Controllers
{
    /// <summary>
    /// Subclasses supply the four abstract steps; this base fixes the order they run in and owns
    /// the stop flag, the locks and the progress object those steps report into.
    /// </summary>
    internal abstract class BaseDownloadTask : ProcessControllerInThreadPool, IDisplayer
    {
        /// <summary>
        /// Makes Dispose run EndProcessTask at most once, whether it is reached from Dispose or
        /// from the finalizer.
        /// </summary>
        bool disposed;

        /// <summary>
        /// Backing values for IDisplayer.Progress and IDisplayer.Message; they are compared with
        /// incoming values so CurrentProgress is written only on a real change.
        /// </summary>
        double _progressValue;
        string _displayMessage;

        /// <summary>
        /// Backing value for IDisplayer.Status, read and written only under _statusSyncLocker
        /// rather than _syncLocker.
        /// </summary>
        int _statusValue;

        const int BUFFER_SIZE = 64 * 1024;
        static readonly TimeSpan BUFFER_READ_TIME_OUT = new TimeSpan(TimeSpan.TicksPerMillisecond *
            Properties.Settings.Default.StreamReadTimeout);

        /// <summary>
        /// Cooperative stop flag: EndProcessTask sets it to true, BeginProcessTask resets it to
        /// false at the start of each run and reads it between steps.
        /// </summary>
        protected bool _stopping;

        /// <summary>
        /// _syncLocker guards reading and replacing this reference through CurrentProgress; setting
        /// fields on the returned object, as the Status and Progress writes do, happens outside
        /// that lock.
        /// </summary>
        protected ProcessProgress _currentProgress;
        protected readonly object _syncLocker;
        protected readonly object _statusSyncLocker;
        /// <summary>
        /// Volatile so a flag set on one thread is seen at once by threads polling ProcessEnded or
        /// ProcessHasStarted.
        /// </summary>
        protected volatile bool _processEnded;
        protected volatile bool _processStarted;

        /// <summary>
        /// RequestToStop calls Abort on this downloader only while it is non-null.
        /// </summary>
        protected VideoDownloader _currentDownloader;
        /// <summary>
        /// Refilled from GetUniqueXmlNameWithoutExtension at each run and null before the first
        /// run.
        /// </summary>
        protected string _xmlBaseUrlName;
        protected IWebProxy _currentProxy;

        /// <summary>
        /// Locks and a fresh ProcessProgress are created here, so CurrentProgress is non-null from
        /// construction unless a caller later assigns null.
        /// </summary>
        public BaseDownloadTask(IServiceProvider parentProvider)
            : base(parentProvider)
        {
            _stopping = false;

            _syncLocker = new object();
            _statusSyncLocker = new object();

            _currentProgress = new ProcessProgress();
        }

        /// <summary>
        /// Dispose(false) does the same work as Dispose(true) here: it only sets the stop flag.
        /// </summary>
        ~BaseDownloadTask()
        {
            Dispose(false);
        }

        /// <summary>
        /// Resolves T through the extension method, passing this task as the provider, so lookups
        /// reach the provider chain handed to the base constructor.
        /// </summary>
        protected T GetService<T>()
        {
            return IServiceProviderExtension.GetService<T>(this);
        }

        #region Abstract Methods

        /// <summary>
        /// Called first in each run; its result becomes XmlBaseUrlName.
        /// </summary>
        protected abstract string GetUniqueXmlNameWithoutExtension();

        /// <summary>
        /// Called once per run; the same folder path is passed to both DownloadContent and
        /// InstallContent.
        /// </summary>
        protected abstract string GetDownloadFolder();

        /// <summary>
        /// Must return before installation starts; a stop flag set while it runs is acted on only
        /// after it returns.
        /// </summary>
        protected abstract void DownloadContent(string targetFolderPath);

        /// <summary>
        /// Runs while status is RunningPostResolutionTask, and only when no stop was requested
        /// after the download.
        /// </summary>
        protected abstract void InstallContent(string targetFolderPath);

        #endregion

        #region Public Properties

        /// <summary>
        /// Must be non-blank before a run starts, or BeginProcessTask throws.
        /// </summary>
        public string BinaryDirPath { get; set; }

        /// <summary>
        /// Must be non-null with a non-blank RemoteId before a run starts, or BeginProcessTask
        /// throws.
        /// </summary>
        public RecordContent RecordDetail { get; set; }

        public string XmlBaseUrlName
        {
            get
            {
                return _xmlBaseUrlName;
            }
        }

        /// <summary>
        /// The setter writes only when the value changes; the volatile backing field makes the new
        /// value visible across threads.
        /// </summary>
        public bool ProcessEnded
        {
            get
            {
                return _processEnded;
            }
            set
            {
                if (_processEnded != value)
                {
                    _processEnded = value;
                }
            }
        }

        public bool ProcessHasStarted
        {
            get
            {
                return _processStarted;
            }
            set
            {
                if (_processStarted != value)
                {
                    _processStarted = value;
                }
            }
        }

        /// <summary>
        /// Both accessors take _syncLocker, so a reader never sees a partly swapped reference; the
        /// setter skips the write when the same instance is assigned.
        /// </summary>
        public ProcessProgress CurrentProgress
        {
            get
            {
                lock (_syncLocker)
                {
                    return _currentProgress;
                }
            }
            set
            {
                lock (_syncLocker)
                {
                    if (_currentProgress != value)
                    {
                        _currentProgress = value;
                    }
                }
            }
        }

        #endregion

        #region Public Methods

        /// <summary>
        /// Fixed order: checks, name, folder, stop check, download, stop check, install, stop
        /// check. Example: if EndProcessTask runs while DownloadContent is working, the download
        /// finishes, the next check throws OperationCanceledException and InstallContent never
        /// runs.
        /// </summary>
        protected override void BeginProcessTask()
        {
            // Cleared so a stop left over from an earlier run does not cancel this one.
            _stopping = false;
            // Status is already Running when any of the checks below throws.
            CurrentProgress.Status = ProcessStatus.Running;

            // Each failed check throws a plain Exception before any subclass step runs, so no
            // folder is requested and nothing is downloaded.
            if (RecordDetail == null)
            {
                throw new Exception("Invalid asset data.");
            }
            if (string.IsNullOrWhiteSpace(RecordDetail.RemoteId))
            {
                throw new Exception("No asset ID is found.");
            }
            if (string.IsNullOrWhiteSpace(BinaryDirPath))
            {
                throw new Exception("Invalid binary data path.");
            }

            // Stored in the field so XmlBaseUrlName reports the name used by this run.
            _xmlBaseUrlName = GetUniqueXmlNameWithoutExtension();
            string targetFolder = GetDownloadFolder();

            // First checkpoint: a stop requested during the name or folder lookup cancels before
            // any download.
            if (_stopping)
            {
                // Request to stop task
                throw new OperationCanceledException();
            }

            DownloadContent(targetFolder);

            if (_stopping)
            {
                // Request to stop task
                throw new OperationCanceledException();
            }

            // Status is replaced here, not combined, so Running is no longer set while installing.
            CurrentProgress.Status = ProcessStatus.RunningPostResolutionTask;

            try
            {
                InstallContent(targetFolder);
            }
            catch (Exception)
            {
                throw;
            }

            // Last checkpoint: a stop requested during installation still ends the run as
            // cancelled, even if InstallContent completed.
            if (_stopping)
            {
                // Request to stop task
                throw new OperationCanceledException();
            }
        }

        /// <summary>
        /// Only raises the flag; a step already running is not interrupted, and BeginProcessTask
        /// reacts at its next checkpoint.
        /// </summary>
        protected override void EndProcessTask()
        {
            _stopping = true;
        }

        /// <summary>
        /// Assigning WebRequest.DefaultWebProxy affects every WebRequest in the process that does
        /// not set its own proxy, not only this task's requests.
        /// </summary>
        protected override void OnProcessStarted(EventArgs e)
        {
            _currentProxy = ProxyUtil.GetCurrentProxySettings();
            System.Net.WebRequest.DefaultWebProxy = _currentProxy;
        }

        /// <summary>
        /// The bitwise OR adds Aborted to whatever bits Status already holds instead of replacing
        /// them, so the step that was running stays visible.
        /// </summary>
        protected override void OnProcessAborted(ProcessAbortedEventArgs e)
        {
            CurrentProgress.Status |= ProcessStatus.Aborted;

            base.OnProcessAborted(e);
        }

        /// <summary>
        /// Only aborts the active downloader; it leaves _stopping unchanged, so BeginProcessTask's
        /// checkpoints respond only to EndProcessTask.
        /// </summary>
        public void RequestToStop()
        {
            if (_currentDownloader != null)
            {
                _currentDownloader.Abort();
            }
        }

        #endregion

        #region Protected Methods

        /// <summary>
        /// The disposing argument is not read, so a call from the finalizer does the same work as
        /// an explicit Dispose.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (!disposed)
            {
                EndProcessTask();

                disposed = true;
            }
        }

        /// <summary>
        /// A blank path or a missing file is a no-op, and any exception from the delete is
        /// swallowed, so this cleanup never throws to the caller.
        /// </summary>
        protected void DeleteFile(string filePath)
        {
            if (string.IsNullOrWhiteSpace(filePath))
            {
                return;
            }

            try
            {
                if (File.Exists(filePath))
                {
                    File.Delete(filePath);
                }
            }
            catch
            {

            }
        }

        /// <summary>
        /// Returns the URL of the chosen resolution without checking its Available flag. Null is
        /// returned for an unhandled value such as None, and also when reading the chapter throws,
        /// for example because chapter or Resolutions is null; both cases are logged.
        /// </summary>
        protected string GetDownloadLink(ElvaRia.Library.Api.Client.Models.WebPlayerApi.WPChapter chapter, DataLocations requiredResolution)
        {
            string requestedDownloadLink = null;
            try
            {
                // Get the download link for the requested resolution
                switch (requiredResolution)
                {
                    case DataLocations.MP4_240:
                        requestedDownloadLink = chapter.Resolutions._240p.Url;
                        break;
                    case DataLocations.MP4_360:
                        requestedDownloadLink = chapter.Resolutions._360p.Url;
                        break;
                    case DataLocations.MP4_480:
                        requestedDownloadLink = chapter.Resolutions._480p.Url;
                        break;
                    case DataLocations.MP4_720:
                        requestedDownloadLink = chapter.Resolutions._720p.Url;
                        break;
                    case DataLocations.MP4_1080:
                        requestedDownloadLink = chapter.Resolutions._1080p.Url;
                        break;
                    // Covers None and any value not listed above; the link stays null after
                    // logging.
                    default:
                        this.GetService<IWriter>().Write(null,
                            string.Format("Unrecognized resolution: {0}", requiredResolution),
                            "{E72592C7-D575-407A-8182-7031C4878F27}");
                        break;
                }
            }
            catch (Exception ex)
            {
                // Any exception from reading the chapter's resolution data is logged here instead
                // of thrown, and the method returns null.
                this.GetService<IWriter>().Write(ex, "An error occurred while retrieving chapter's download link.",
                    "{E5D60B2D-A4EA-4849-B143-2DF5EBEFBB95}");
            }

            return requestedDownloadLink;
        }

        /// <summary>
        /// Tries tiers from 1080p down and returns the first one where every chapter has Available
        /// set and a non-blank Url. Example: with 3 chapters, 1080p usable in 2 and 720p in all 3,
        /// the result is MP4_720. An empty chapter list gives 0 == 0 at the first tier, so it
        /// returns MP4_1080.
        /// </summary>
        protected DataLocations GetHighestOnlineResolution(MasterVideoAsset video)
        {
            // Stays None when no tier is usable by every chapter, or when Chapters or a chapter's
            // data is null and the catch below logs the exception.
            DataLocations highestResolution = DataLocations.None;
            try
            {
                // Reference value
                int totalChapterCount = video.Chapters.Count();

                // 1080p
                if (video.Chapters.Count(
                    c => c.Resolutions._1080p.Available &&
                        !string.IsNullOrWhiteSpace(c.Resolutions._1080p.Url)) == totalChapterCount)
                {
                    highestResolution = DataLocations.MP4_1080;
                }
                // 720p
                else if (video.Chapters.Count(
                    c => c.Resolutions._720p.Available &&
                        !string.IsNullOrWhiteSpace(c.Resolutions._720p.Url)) == totalChapterCount)
                {
                    highestResolution = DataLocations.MP4_720;
                }
                // 480p
                else if (video.Chapters.Count(
                    c => c.Resolutions._480p.Available &&
                        !string.IsNullOrWhiteSpace(c.Resolutions._480p.Url)) == totalChapterCount)
                {
                    highestResolution = DataLocations.MP4_480;
                }
                // 360p
                else if (video.Chapters.Count(
                    c => c.Resolutions._360p.Available &&
                        !string.IsNullOrWhiteSpace(c.Resolutions._360p.Url)) == totalChapterCount)
                {
                    highestResolution = DataLocations.MP4_360;
                }
                // 240p
                else if (video.Chapters.Count(
                    c => c.Resolutions._240p.Available &&
                        !string.IsNullOrWhiteSpace(c.Resolutions._240p.Url)) == totalChapterCount)
                {
                    highestResolution = DataLocations.MP4_240;
                }
            }
            catch (Exception ex)
            {
                this.GetService<IWriter>().Write(ex, "An error occurred while determining the video's highest resolution.",
                    "{091B875B-487F-464D-A9EE-0714F3F50CB1}");
            }

            return highestResolution;
        }

        /// <summary>
        /// A null rating or an unmatched region gives 7. Both the two- and three-letter codes are
        /// accepted, ignoring case. regionCode must be non-null once a rating is present, because
        /// Equals is called on it.
        /// </summary>
        protected int MapMasterRatingToPublisherRating(VideoRating masterRating, string regionCode)
        {
            if (masterRating == null)
            {
                return 7;
            }

            if (regionCode.Equals("AU", StringComparison.OrdinalIgnoreCase) ||
                regionCode.Equals("AUS", StringComparison.OrdinalIgnoreCase))
            {
                return MapAURating(masterRating.Id);
            }
            else if (regionCode.Equals("UK", StringComparison.OrdinalIgnoreCase) ||
                regionCode.Equals("GBR", StringComparison.OrdinalIgnoreCase))
            {
                return MapUKRating(masterRating.Id);
            }
            else if (regionCode.Equals("NZ", StringComparison.OrdinalIgnoreCase) ||
                regionCode.Equals("NZL", StringComparison.OrdinalIgnoreCase))
            {
                return MapNZRating(masterRating.Id);
            }
            else if (regionCode.Equals("ZA", StringComparison.OrdinalIgnoreCase) ||
                regionCode.Equals("ZAF", StringComparison.OrdinalIgnoreCase))
            {
                return MapZARating(masterRating.Id);
            }

            return 7;
        }

        /// <summary>
        /// Maps each audience to a publisher id, sorted ascending. The smallest id is looked up
        /// among Lower levels and the largest among Upper levels, and their AudienceIndex values
        /// are added. Example: AU audiences 64 and 66 map to [2, 4], so the result is the
        /// AudienceIndex of the Lower level with ID 2 plus that of the Upper level with ID 4.
        /// </summary>
        protected int MapMasterAudiencesToPublisherAudienceValue(List<Audience> masterAudiences, string regionCode)
        {
            if (masterAudiences == null || !masterAudiences.Any())
            {
                return 0; // 0: Not Set
            }

            // Unlike the rating mapper, this path accepts a null regionCode: string.Compare does
            // not match it, so the list comes back empty and 0 is returned.
            List<int> sortedPublisherAudienceIds = GetPublisherAudienceIds(masterAudiences, regionCode);
            if (sortedPublisherAudienceIds == null || !sortedPublisherAudienceIds.Any())
            {
                return 0; // 0: Not Set
            }

            List<Level> lowerAudienceLevels = ElvaRia.Resources.GetAudienceLevelInfo(Level.RangePosition.Lower);
            List<Level> upperAudienceLevels = ElvaRia.Resources.GetAudienceLevelInfo(Level.RangePosition.Upper);

            // Get the range (lower and upper) index based from the available values in Publisher
            Level selectedLowAudienceLevel = lowerAudienceLevels.FirstOrDefault(
                al => al.ID == sortedPublisherAudienceIds.Min());
            // If either end has no matching level in its list, neither index is used and the
            // result falls through to 0.
            Level selectedHighAudienceLevel = upperAudienceLevels.FirstOrDefault(
                al => al.ID == sortedPublisherAudienceIds.Max());
            if (selectedLowAudienceLevel != null && selectedHighAudienceLevel != null)
            {
                return selectedLowAudienceLevel.AudienceIndex + selectedHighAudienceLevel.AudienceIndex;
            }

            return 0; // 0: Not Set
        }

        /// <summary>
        /// Tests only the exception's own type, in the order shown, and never looks at inner
        /// exceptions; a WebException wrapped in another exception gets the generic message. ex
        /// must be non-null.
        /// </summary>
        protected string ConvertExceptionToMessage(Exception ex, string targetFolder)
        {
            string errorMessage = ex.Message;

            if (ex is IOException)
            {
                // System IO error
                errorMessage = string.Format("Failed to download the file due to I/O error.{0}{0}" +
                    "Please make sure that the download folder '{1}' has sufficient storage space and " +
                    "appropriate read/write permission.",
                    Environment.NewLine, targetFolder);
            }
            else if (ex is TimeoutException)
            {
                // WCF error
                errorMessage = string.Format("Failed to download the file due to network error.{0}{0}" +
                    "Please make sure Internet connectivity is available.",
                    Environment.NewLine);
            }
            else if (ex is WebException)
            {
                // Web error
                if (ex.Message.Contains("407"))
                {
                    // Matches "407", the HTTP status for proxy authentication required, anywhere
                    // in the message text, not only in a status field.
                    errorMessage = string.Format("Failed to authenticate with proxy server.{0}{0}" +
                        "Please contact your IT department to make sure the proxy credentials are correct.",
                        Environment.NewLine);
                }
                else
                {
                    errorMessage = string.Format("Failed to download the file due to network error.{0}{0}" +
                        "Please make sure Internet connectivity is available.",
                        Environment.NewLine);
                }
            }
            else
            {
                // Any other exception type keeps its original message, placed after a generic
                // heading.
                errorMessage = string.Format("Failed to download the file.{0}{0}Error Details: {1}",
                    Environment.NewLine, ex.Message);
            }

            return errorMessage;
        }

        /// <summary>
        /// Query and fragment are cut off before taking the extension. Example: "subs/en.vtt?sig=1"
        /// gives ".vtt". A null URL, a URL with no extension, or an exception from GetExtension
        /// leaves the ".srt" default.
        /// </summary>
        protected string GetSubtitleExtension(string subtitleUrl)
        {
            string subtitleExtension = ".srt";

            try
            {
                string retrievedSubtitleExtension = Path.GetExtension(subtitleUrl?.Split('?', '#')[0]);
                if (!string.IsNullOrWhiteSpace(retrievedSubtitleExtension))
                {
                    subtitleExtension = retrievedSubtitleExtension;
                }
            }
            catch (Exception ex)
            {
                this.GetService<IWriter>()?.Write(ex, null, "{E3957E4A-27FD-4B70-997F-946D933FEF22}");
            }

            return subtitleExtension;
        }

        #endregion

        #region IDisplayer Members

        /// <summary>
        /// Explicit interface members are reachable only through an IDisplayer reference; a change
        /// is copied into CurrentProgress.Progress, without taking a lock.
        /// </summary>
        double IDisplayer.Progress
        {
            get
            {
                return _progressValue;
            }
            set
            {
                if (_progressValue != value)
                {
                    _progressValue = value;
                    CurrentProgress.Progress = value;
                }
            }
        }

        /// <summary>
        /// Like Progress, only a changed message is copied into CurrentProgress.Message.
        /// </summary>
        string IDisplayer.Message
        {
            get
            {
                return _displayMessage;
            }
            set
            {
                if (_displayMessage != value)
                {
                    _displayMessage = value;
                    CurrentProgress.Message = value;
                }
            }
        }

        /// <summary>
        /// Read and written under _statusSyncLocker. The int is cast straight to ProcessStatus, so
        /// callers must use the enum's numeric values, and the write replaces every status bit,
        /// unlike the OR in OnProcessAborted.
        /// </summary>
        int IDisplayer.Status
        {
            get
            {
                lock (_statusSyncLocker)
                {
                    return _statusValue;
                }
            }
            set
            {
                lock (_statusSyncLocker)
                {
                    if (_statusValue != value)
                    {
                        _statusValue = value;
                        CurrentProgress.Status = (ProcessStatus)value;
                    }
                }
            }
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Every unlisted id, and the id listed first, gives 7; two ids share 6, so the output runs
        /// from 1 to 7.
        /// </summary>
        private int MapAURating(ulong masterRatingId)
        {
            int publisherRatingValue = 7;

            switch (masterRatingId)
            {
                case 55:
                    publisherRatingValue = 7;
                    break;
                case 56:
                    publisherRatingValue = 1;
                    break;
                case 57:
                    publisherRatingValue = 2;
                    break;
                case 58:
                    publisherRatingValue = 3;
                    break;
                case 59:
                    publisherRatingValue = 4;
                    break;
                case 60:
                    publisherRatingValue = 5;
                    break;
                case 61:
                    publisherRatingValue = 6;
                    break;
                case 62:
                    publisherRatingValue = 6;
                    break;
                default:
                    publisherRatingValue = 7;
                    break;
            }

            return publisherRatingValue;
        }

        /// <summary>
        /// Id 195 is placed between 110 and 111 and gives 3; two ids give 5 and two give 6, and
        /// anything unlisted gives 7.
        /// </summary>
        private int MapNZRating(ulong masterRatingId)
        {
            int publisherRatingValue = 7;

            switch (masterRatingId)
            {
                case 108:
                    publisherRatingValue = 7;
                    break;
                case 109:
                    publisherRatingValue = 1;
                    break;
                case 110:
                    publisherRatingValue = 2;
                    break;
                case 195:
                    publisherRatingValue = 3;
                    break;
                case 111:
                    publisherRatingValue = 4;
                    break;
                case 112:
                    publisherRatingValue = 5;
                    break;
                case 113:
                    publisherRatingValue = 5;
                    break;
                case 114:
                    publisherRatingValue = 6;
                    break;
                case 115:
                    publisherRatingValue = 6;
                    break;
                default:
                    publisherRatingValue = 7;
                    break;
            }

            return publisherRatingValue;
        }

        /// <summary>
        /// No id here gives 1, so output runs from 2 to 7, with two ids sharing 6.
        /// </summary>
        private int MapUKRating(ulong masterRatingId)
        {
            int publisherRatingValue = 7;

            switch (masterRatingId)
            {
                case 179:
                    publisherRatingValue = 7;
                    break;
                case 180:
                    publisherRatingValue = 2;
                    break;
                case 181:
                    publisherRatingValue = 3;
                    break;
                case 182:
                    publisherRatingValue = 4;
                    break;
                case 183:
                    publisherRatingValue = 5;
                    break;
                case 184:
                    publisherRatingValue = 6;
                    break;
                case 185:
                    publisherRatingValue = 6;
                    break;
                default:
                    publisherRatingValue = 7;
                    break;
            }

            return publisherRatingValue;
        }

        /// <summary>
        /// Three consecutive ids all give 4; anything unlisted gives 7.
        /// </summary>
        private int MapZARating(ulong masterRatingId)
        {
            int publisherRatingValue = 7;

            switch (masterRatingId)
            {
                case 150586:
                    publisherRatingValue = 7;
                    break;
                case 150587:
                    publisherRatingValue = 1;
                    break;
                case 150588:
                    publisherRatingValue = 2;
                    break;
                case 150589:
                    publisherRatingValue = 3;
                    break;
                case 150590:
                    publisherRatingValue = 4;
                    break;
                case 150591:
                    publisherRatingValue = 4;
                    break;
                case 150592:
                    publisherRatingValue = 4;
                    break;
                case 150593:
                    publisherRatingValue = 5;
                    break;
                case 150594:
                    publisherRatingValue = 6;
                    break;
                default:
                    publisherRatingValue = 7;
                    break;
            }

            return publisherRatingValue;
        }

        /// <summary>
        /// Region codes are compared ignoring case with string.Compare. Null audiences are skipped,
        /// duplicate ids are kept, and an unmatched region gives an empty list. Sorting ascending
        /// puts the minimum first and the maximum last for the caller.
        /// </summary>
        private List<int> GetPublisherAudienceIds(IEnumerable<Audience> masterAudiences, string regionCode)
        {
            List<int> publisherAudienceIds = new List<int>();

            if (string.Compare(regionCode, "AU", true) == 0 || string.Compare(regionCode, "AUS", true) == 0)
            {
                foreach (Audience masterAudience in masterAudiences)
                {
                    if (masterAudience != null)
                    {
                        publisherAudienceIds.Add(MapAUAudience(masterAudience.Id));
                    }
                }
            }
            else if (string.Compare(regionCode, "UK", true) == 0 || string.Compare(regionCode, "GBR", true) == 0)
            {
                foreach (Audience masterAudience in masterAudiences)
                {
                    if (masterAudience != null)
                    {
                        publisherAudienceIds.Add(MapUKAudience(masterAudience.Id));
                    }
                }
            }
            else if (string.Compare(regionCode, "NZ", true) == 0 || string.Compare(regionCode, "NZL", true) == 0)
            {
                foreach (Audience masterAudience in masterAudiences)
                {
                    if (masterAudience != null)
                    {
                        publisherAudienceIds.Add(MapNZAudience(masterAudience.Id));
                    }
                }
            }
            else if (string.Compare(regionCode, "ZA", true) == 0 || string.Compare(regionCode, "ZAF", true) == 0)
            {
                foreach (Audience masterAudience in masterAudiences)
                {
                    if (masterAudience != null)
                    {
                        publisherAudienceIds.Add(MapZAAudience(masterAudience.Id));
                    }
                }
            }

            publisherAudienceIds.Sort();

            return publisherAudienceIds;
        }

        /// <summary>
        /// The explicit case for the id giving 7 returns the same value as the default branch, so
        /// unknown ids are treated the same way.
        /// </summary>
        private int MapAUAudience(ulong masterAudienceId)
        {
            int publisherAudienceId = 7;

            switch (masterAudienceId)
            {
                case 63:
                    publisherAudienceId = 1;
                    break;
                case 64:
                    publisherAudienceId = 2;
                    break;
                case 65:
                    publisherAudienceId = 3;
                    break;
                case 66:
                    publisherAudienceId = 4;
                    break;
                case 67:
                    publisherAudienceId = 5;
                    break;
                case 68:
                    publisherAudienceId = 6;
                    break;
                case 3660543:
                    publisherAudienceId = 7;
                    break;
                default:
                    publisherAudienceId = 7;
                    break;
            }

            return publisherAudienceId;
        }

        /// <summary>
        /// Same shape as the AU map: six ids give 1 to 6, and the listed id and every unlisted id
        /// give 7.
        /// </summary>
        private int MapNZAudience(ulong masterAudienceId)
        {
            int publisherAudienceId = 7;

            switch (masterAudienceId)
            {
                case 116:
                    publisherAudienceId = 1;
                    break;
                case 117:
                    publisherAudienceId = 2;
                    break;
                case 118:
                    publisherAudienceId = 3;
                    break;
                case 119:
                    publisherAudienceId = 4;
                    break;
                case 120:
                    publisherAudienceId = 5;
                    break;
                case 121:
                    publisherAudienceId = 6;
                    break;
                case 3660545:
                    publisherAudienceId = 7;
                    break;
                default:
                    publisherAudienceId = 7;
                    break;
            }

            return publisherAudienceId;
        }

        /// <summary>
        /// Same shape as the AU map, with a different id range giving 1 to 6 and 7 for the rest.
        /// </summary>
        private int MapUKAudience(ulong masterAudienceId)
        {
            int publisherAudienceId = 7;

            switch (masterAudienceId)
            {
                case 186:
                    publisherAudienceId = 1;
                    break;
                case 187:
                    publisherAudienceId = 2;
                    break;
                case 188:
                    publisherAudienceId = 3;
                    break;
                case 189:
                    publisherAudienceId = 4;
                    break;
                case 190:
                    publisherAudienceId = 5;
                    break;
                case 191:
                    publisherAudienceId = 6;
                    break;
                case 3660544:
                    publisherAudienceId = 7;
                    break;
                default:
                    publisherAudienceId = 7;
                    break;
            }

            return publisherAudienceId;
        }

        /// <summary>
        /// The id that gives 7 sits just below the six ids giving 1 to 6; unlisted ids also give 7.
        /// </summary>
        private int MapZAAudience(ulong masterAudienceId)
        {
            int publisherAudienceId = 7;

            switch (masterAudienceId)
            {
                case 3660547:
                    publisherAudienceId = 1;
                    break;
                case 3660548:
                    publisherAudienceId = 2;
                    break;
                case 3660549:
                    publisherAudienceId = 3;
                    break;
                case 3660550:
                    publisherAudienceId = 4;
                    break;
                case 3660551:
                    publisherAudienceId = 5;
                    break;
                case 3660552:
                    publisherAudienceId = 6;
                    break;
                case 3660546:
                    publisherAudienceId = 7;
                    break;
                default:
                    publisherAudienceId = 7;
                    break;
            }

            return publisherAudienceId;
        }

        #endregion
    }
}
