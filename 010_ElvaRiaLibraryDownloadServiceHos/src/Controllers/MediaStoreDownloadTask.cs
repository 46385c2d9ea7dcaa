/*
 * Downloads one hosted media-store asset into a work folder and then installs its metadata for
 * sharing. Chapter videos, each with an optional subtitle, and then resource files are fetched one
 * at a time. Each fetch uses a new VideoDownloader whose event handlers write into the base
 * CurrentProgress and into _currentException, and the download loops read both after each Execute
 * call to decide whether to stop. Finished files are renamed from a temporary extension to their
 * real one, and chapter videos are encrypted in place. InstallContent expects the files left by
 * DownloadContent: it hashes and renames resources, copies the cover image, records the subject
 * locally, saves a ClkPackage and acknowledges the record.
 */
using System;
using System.Linq;
using ElvaRia.Data.Local;
using System.IO;
using ElvaRia.Upload.Components.Net.Download;
using ElvaRia.Upload.Components;
using System.ComponentModel;
using ElvaRiaPackageUtil;
using ElvaRia.Library.Api.Client.Models.WebPlayerApi;
using System.Net;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Library.Api.Client.Models;
using ElvaRia.Publisher.LiteDataStore.Models;
using ElvaRia.Publisher.LiteDataStore;
using ElvaRia.MediaStore.Components;

namespace ElvaRia.Library.DownloadService.Host.Controllers
{
    /// <summary>
    /// Media-store flavour of BaseDownloadTask. The base class supplies RecordDetail,
    /// CurrentProgress, services, the proxy and the current downloader slot, and this class fills
    /// in the folder naming, download and install steps.
    /// </summary>
    class MediaStoreDownloadTask : BaseDownloadTask
    {
        /// <summary>
        /// Set on the first Dispose call. base.Dispose is still called on every call, whether or
        /// not this flag was already set.
        /// </summary>
        private bool disposed;

        /// <summary>
        /// Every file is written under this extension while it downloads.
        /// VideoDownloader_DownloadFinished renames it to the real extension, so a file still
        /// ending in .cvms was never finished.
        /// </summary>
        private const string TEMP_DOWNLOAD_EXTENSION = ".cvms";
        /// <summary>
        /// Reset to null before each download and set by VideoDownloader_DownloadExceptionThrown or
        /// VideoDownloader_DownloadFinished. A non-null value after Execute ends the chapter or
        /// resource loop and becomes the task's error.
        /// </summary>
        private System.Exception _currentException;       // Keep for last downloader's exception

        /// <summary>
        /// Generate a unique name for the work folder and xml file name
        /// </summary>
        /// <returns></returns>
        protected override string GetUniqueXmlNameWithoutExtension()
        {
            // Starts from the remote asset id and appends a counter until neither a folder nor a
            // .xml file of that name exists. For example, if "123" and "123(1)" are taken, the
            // result is "123(2)".
            string baseName = base.RecordDetail.RemoteId;
            string tempName = baseName;
            int count = 0;

            // The shared media store folder is created first so the existence checks below run
            // against a real directory.
            string sharedFolderPath = IO.LongPath.Combine(base.BinaryDirPath, "Shared", ElvaRia.Components.CommonFolder.MediaStoreFolder.Instance.Path);
            if (!Directory.Exists(sharedFolderPath))
                Directory.CreateDirectory(sharedFolderPath);

            // Ends as soon as a free name is found. The counter only grows, so each pass tries a
            // name not tried before.
            while (true)
            {
                string newPath = IO.LongPath.Combine(sharedFolderPath, tempName);
                if (!File.Exists(string.Format("{0}.xml", newPath)) && !Directory.Exists(newPath))
                    break;

                tempName = string.Format("{0}({1})", baseName, ++count);
            } //end while

            return tempName;
        }

        protected override string GetDownloadFolder()
        {
            // The work folder sits in the same shared media store folder that the unique-name
            // probe checks, named by the base's _xmlBaseUrlName. It is created if absent.
            string downloadFolderPath = IO.LongPath.Combine(base.BinaryDirPath, "Shared",
                ElvaRia.Components.CommonFolder.MediaStoreFolder.Instance.Path, base._xmlBaseUrlName);

            if (!Directory.Exists(downloadFolderPath))
                Directory.CreateDirectory(downloadFolderPath);

            return downloadFolderPath;
        }

        /// <summary>
        /// Download content files
        /// </summary>
        /// <param name="targetFolderPath"></param>
        protected override void DownloadContent(string targetFolderPath)
        {
            DownloadContentFiles(targetFolderPath);
        }

        protected override void InstallContent(string targetFolderPath)
        {
            InstallContentMetaData(targetFolderPath);
        }

        protected override void Dispose(bool disposing)
        {
            // The flag has no other use in this class. Cleanup of the downloader and other shared
            // members is left to the base implementation.
            if (!disposed)
            {
                disposed = true;
            }

            // Call base class implementation
            base.Dispose(disposing);
        }

        public MediaStoreDownloadTask(IServiceProvider parentProvider)
            : base(parentProvider) { }

        /// <summary>
        /// Passes false, the usual finalizer convention, so that managed members are not treated as
        /// disposing.
        /// </summary>
        ~MediaStoreDownloadTask()
        {
            Dispose(false);
        }

        #region Content Files Download & Install

        /// <summary>
        /// Download the content file to the specified folder location
        /// </summary>
        /// <param name="targetFolder"></param>
        private void DownloadContentFiles(string targetFolder)
        {
            // Progress is reset here, although each downloader's started event resets it again for
            // every file.
            base.CurrentProgress.Progress = 0;
            base.CurrentProgress.Status = ProcessStatus.Working;
            base.CurrentProgress.Message = "Download started.";

            RecordContent contentInfo = base.RecordDetail;
            // The remote id is required because it is used to look up the asset details below.
            if (string.IsNullOrWhiteSpace(contentInfo.RemoteId))
                throw new ArgumentException("Invalid asset Id is found in hosted collection content.");

            // A null result, a null chapter list or an empty chapter list each end the task with
            // an exception before any file is fetched.
            MasterVideoAsset assetInfo = base.GetService<ITransactionManager>().GetAssetDetails<MasterVideoAsset>(contentInfo.RemoteId);

            if (assetInfo == null)
                throw new Exception(string.Format("Failed to retrieve the hosted collection content details (Asset ID: {0}).", contentInfo.RemoteId));

            if (assetInfo.Chapters == null)
                throw new Exception(string.Format("No chapter details is found for the given content (Asset ID: {0}).", contentInfo.RemoteId));

            if (assetInfo.Chapters.Count <= 0)
                throw new Exception(string.Format("No chapter is found for the given content (Asset ID: {0}).", contentInfo.RemoteId));

            // One resolution is chosen for all chapters. None means no such common resolution
            // exists, and the task fails.
            DataLocations videoResolution = GetHighestOnlineResolution(assetInfo);
            if (videoResolution == DataLocations.None)
                throw new Exception(string.Format("No common resolution is applied for all chapters (Asset ID: {0}).", contentInfo.RemoteId));

            IWriter logWriter = base.GetService<IWriter>();

            logWriter.Write(null, string.Format("The video's highest Online resolution is {0} (Video Title: {1}; Tracking Code: {2})",
                videoResolution, assetInfo.Name, assetInfo.TrackingCode), "{003AF605-7A79-4437-86FC-8A131B7761A9}");

            // The step is 1-based and shared by a chapter and its subtitle, so both report as, for
            // example, 2 of 5.
            int step = 1;
            int totalStep = assetInfo.Chapters.Count;
            foreach (WPChapter chapInfo in assetInfo.Chapters)
            {
                try
                {
                    // An empty link for any chapter throws, which the catch below turns into an
                    // Error status for the whole task.
                    string playUrl = GetDownloadLink(chapInfo, videoResolution);

                    if (string.IsNullOrWhiteSpace(playUrl))
                        throw new Exception(string.Format("No download link is available (Chapter Checksum: {0}).", chapInfo.Checksum));

                    // The temporary name is the chapter checksum plus .cvms. For example, checksum
                    // ABC downloads to ABC.cvms in the target folder.
                    string targetFilePath = IO.LongPath.Combine(targetFolder, string.Format("{0}{1}", chapInfo.Checksum, TEMP_DOWNLOAD_EXTENSION));
                    _currentException = null;

                    // Only the reference is dropped here; the earlier downloader is not otherwise
                    // released.
                    if (base._currentDownloader != null)
                        base._currentDownloader = null;

                    base._currentDownloader = new VideoDownloader(playUrl, targetFilePath);
                    base._currentDownloader.Proxy = base._currentProxy;
                    base._currentDownloader.ConnectionTimeout = 60;
                    base._currentDownloader.FileExtension = VideoUtility.GetVideoFileExtension(playUrl);
                    base._currentDownloader.DownloadFileType = FileType.Chapter;
                    base._currentDownloader.TotalTasks = totalStep;
                    base._currentDownloader.CurrentTaskSequenceId = step;

                    // Handlers are attached to each new downloader, so only the file now being
                    // fetched reports into CurrentProgress.
                    base._currentDownloader.ProgressChanged += new EventHandler<System.Net.DownloadProgressChangedEventArgs>(VideoDownloader_DownloadProgressChanged);
                    base._currentDownloader.DownloadStarted += new EventHandler(VideoDownloader_DownloadStarted);
                    base._currentDownloader.DownloadFinished += new EventHandler(VideoDownloader_DownloadFinished);
                    base._currentDownloader.DownloadExceptionThrown += new EventHandler<System.ComponentModel.AsyncCompletedEventArgs>(VideoDownloader_DownloadExceptionThrown);
                    base._currentDownloader.DownloadCancelled += new EventHandler(VideoDownloader_DownloadCancelled);

                    // The checks after this call read state that the handlers have already set by
                    // the time Execute returns.
                    base._currentDownloader.Execute();
                    base._currentDownloader = null;

                    // Cancellation is detected through the Downloading and Cancelled flag bits in
                    // the status that the cancelled handler writes. Either cancellation or a
                    // recorded error stops the chapter loop.
                    if ((base.CurrentProgress.Status & ProcessStatus.Downloading) > 0 && (base.CurrentProgress.Status & ProcessStatus.Cancelled) > 0)
                        break;
                    else if (_currentException != null)
                        break;
                }
                catch (Exception ex)
                {
                    // Anything thrown synchronously, such as a missing link or a failed setup,
                    // marks the task as Error with the chapter message and is rethrown.
                    base.CurrentProgress.Status = ProcessStatus.Error;
                    base.CurrentProgress.Message = string.Format("Download chapter failed. {0}", ex.Message);
                    throw;
                }

                // Try to download the subtitle...
                if (!string.IsNullOrWhiteSpace(chapInfo.SubTitle))
                {
                    try
                    {
                        // This reuses the chapter's temporary name. The finished chapter has
                        // already been renamed away from that name by
                        // VideoDownloader_DownloadFinished.
                        string chapSubtitlePath = IO.LongPath.Combine(targetFolder, string.Format("{0}{1}", chapInfo.Checksum, TEMP_DOWNLOAD_EXTENSION));
                        _currentException = null;

                        if (base._currentDownloader != null)
                            base._currentDownloader = null;

                        base._currentDownloader = new VideoDownloader(chapInfo.SubTitle, chapSubtitlePath);
                        base._currentDownloader.Proxy = base._currentProxy;
                        base._currentDownloader.ConnectionTimeout = 60;
                        base._currentDownloader.FileExtension = GetSubtitleExtension(chapInfo.SubTitle);   // The security token can be appended to the end of the URL, so we need to compute its extension
                        base._currentDownloader.DownloadFileType = FileType.Subtitle;
                        base._currentDownloader.TotalTasks = totalStep;
                        base._currentDownloader.CurrentTaskSequenceId = step;

                        base._currentDownloader.ProgressChanged += new EventHandler<System.Net.DownloadProgressChangedEventArgs>(VideoDownloader_DownloadProgressChanged);
                        base._currentDownloader.DownloadStarted += new EventHandler(VideoDownloader_DownloadStarted);
                        base._currentDownloader.DownloadFinished += new EventHandler(VideoDownloader_DownloadFinished);
                        base._currentDownloader.DownloadExceptionThrown += new EventHandler<System.ComponentModel.AsyncCompletedEventArgs>(VideoDownloader_DownloadExceptionThrown);
                        base._currentDownloader.DownloadCancelled += new EventHandler(VideoDownloader_DownloadCancelled);

                        base._currentDownloader.Execute();
                        base._currentDownloader = null;

                        // A cancel during the subtitle also leaves the chapter loop through this
                        // break.
                        if ((base.CurrentProgress.Status & ProcessStatus.Downloading) > 0 && (base.CurrentProgress.Status & ProcessStatus.Cancelled) > 0)
                            break;
                        else if (_currentException != null)
                        {
                            // A 404 from the server is logged as a plain note without the
                            // exception. Any other subtitle error is logged with it.
                            if (_currentException is WebException &&
                                ((WebException)_currentException).Response is HttpWebResponse &&
                                ((HttpWebResponse)((WebException)_currentException).Response).StatusCode == HttpStatusCode.NotFound)
                            {
                                logWriter.Write(null, string.Format("The subtitle ({0}) cannot be found in remote server.", chapInfo.SubTitle), "{84C9D9EA-9603-4797-B5D0-FDF959DFBEA8}");
                            }
                            else
                                logWriter.Write(_currentException, string.Format("An error occurred while downloading the chapter subtitle from {0}.", chapInfo.SubTitle), "{AFC6A0E9-FCAC-4728-BD0E-0230672C740A}");

                            // Subtitle failures never fail the task. Clearing the error here keeps
                            // the check after the loop from reporting a chapter failure, and the
                            // partial file is removed.
                            _currentException = null; // reset the error of subtitle downloading
                            DeleteFile(chapSubtitlePath);  // We also delete those downloaded subtitles when they fail to download
                        }
                    }
                    catch (Exception ex)
                    {
                        // Exceptions from the subtitle attempt are only logged, and the next
                        // chapter proceeds.
                        logWriter.Write(ex, string.Format("Failed to download the subtitle from {0}.", chapInfo.SubTitle), "{863E2F14-6AAE-42F2-93EB-A2F5BF8C88C3}");
                    }
                }

                ++step;
            } //end foreach

            // Handle exception...
            if ((base.CurrentProgress.Status & ProcessStatus.Downloading) > 0 && (base.CurrentProgress.Status & ProcessStatus.Cancelled) > 0)
                throw new OperationCanceledException("The download operation was cancelled by user");
            else if (_currentException != null)
            {
                // Any error left after the loop came from a chapter. The status becomes Error with
                // a message built from the exception and folder, and the error is thrown wrapped.
                base.CurrentProgress.Status = ProcessStatus.Error;
                base.CurrentProgress.Message = ConvertExceptionToMessage(_currentException, targetFolder);
                throw new Exception("Download chapter file exception.", _currentException);
            }

            // Download resources..
            if (assetInfo.Resources != null && assetInfo.Resources.Count > 0)
            {
                // Resources have their own 1-based counter and total, separate from the chapter
                // steps.
                int resourceStep = 1;
                int totalResourceStep = assetInfo.Resources.Count;
                foreach (ElvaRia.Library.Api.Client.Models.Resource currentResource in assetInfo.Resources)
                {
                    try
                    {
                        string playUrl = currentResource.FileUrl;
                        if (string.IsNullOrWhiteSpace(playUrl))
                        {
                            // A resource with no URL is logged and skipped without failing the
                            // task.
                            logWriter.Write(null, string.Format("No download link is available (Resource File Name: {0}).", currentResource.FileName), "{7647111D-6C79-4D9A-A58E-CC030CFEE531}");
                            continue;
                        }

                        // Resources are saved under their id rather than a checksum. The checksum
                        // is computed at install time.
                        string targetFilePath = IO.LongPath.Combine(targetFolder, string.Format("{0}{1}", currentResource.Id, TEMP_DOWNLOAD_EXTENSION));
                        _currentException = null;

                        if (base._currentDownloader != null)
                            base._currentDownloader = null;

                        base._currentDownloader = new VideoDownloader(playUrl, targetFilePath);
                        base._currentDownloader.Proxy = base._currentProxy;
                        base._currentDownloader.ConnectionTimeout = 60;
                        // The extension comes from the resource record, and the install step later
                        // looks for the file as id plus this extension.
                        base._currentDownloader.FileExtension = currentResource.Ext;
                        base._currentDownloader.DownloadFileType = FileType.Resource;
                        base._currentDownloader.TotalTasks = totalResourceStep;
                        base._currentDownloader.CurrentTaskSequenceId = resourceStep;

                        base._currentDownloader.ProgressChanged += new EventHandler<System.Net.DownloadProgressChangedEventArgs>(VideoDownloader_DownloadProgressChanged);
                        base._currentDownloader.DownloadStarted += new EventHandler(VideoDownloader_DownloadStarted);
                        base._currentDownloader.DownloadFinished += new EventHandler(VideoDownloader_DownloadFinished);
                        base._currentDownloader.DownloadExceptionThrown += new EventHandler<System.ComponentModel.AsyncCompletedEventArgs>(VideoDownloader_DownloadExceptionThrown);
                        base._currentDownloader.DownloadCancelled += new EventHandler(VideoDownloader_DownloadCancelled);

                        base._currentDownloader.Execute();
                        base._currentDownloader = null;

                        if ((base.CurrentProgress.Status & ProcessStatus.Downloading) > 0 && (base.CurrentProgress.Status & ProcessStatus.Cancelled) > 0)
                            break;
                        else if (_currentException != null)
                            break;

                        // The counter advances only after a download, so skipped entries are not
                        // counted. With resources A (no URL) and B, B reports as 1 of 2.
                        ++resourceStep;
                    }
                    catch (Exception ex)
                    {
                        // As with chapters, a synchronous failure marks Error and rethrows.
                        base.CurrentProgress.Status = ProcessStatus.Error;
                        base.CurrentProgress.Message = string.Format("Download resource failed. {0}", ex.Message);
                        throw;
                    }
                } //end foreach; loop resource files in the media store

                // Handle exception...
                if ((base.CurrentProgress.Status & ProcessStatus.Downloading) > 0 && (base.CurrentProgress.Status & ProcessStatus.Cancelled) > 0)
                    throw new OperationCanceledException("The download operation was cancelled by user");
                else if (_currentException != null)
                {
                    // A resource error left after the loop fails the task the same way a chapter
                    // error does.
                    base.CurrentProgress.Status = ProcessStatus.Error;
                    base.CurrentProgress.Message = ConvertExceptionToMessage(_currentException, targetFolder);
                    throw new Exception("Download resource file exception.", _currentException);
                }
            } //end if

            // Reached only when no cancellation or error stopped either loop.
            base.CurrentProgress.Status = ProcessStatus.WorkDone;
            base.CurrentProgress.Message = "Download completed.";
            base.CurrentProgress.Progress = 1;
        }

        /// <summary>
        /// Install the content files
        /// </summary>
        /// <param name="targetFolder"></param>
        private void InstallContentMetaData(string targetFolder)
        {
            // These defaults stand only if the cover import fails. CoverImage is attached only
            // when a checksum was computed.
            string covImgChecksum = null;
            long covImgSize = 0;
            string covImgExt = ".jpg";
            try
            {
                // Install reports progress in three stages: 0.3 after the cover, 0.6 after the
                // package is built, and 1 when done.
                this.CurrentProgress.Progress = 0;
                this.CurrentProgress.Status = ProcessStatus.Packaging;
                this.CurrentProgress.Message = "Installing content...";

                #region Import cover image into working folder
                if (base.RecordDetail.CoverImageUri != null)
                {
                    try
                    {
                        IResourceManager resourceManager = this.GetService<IResourceManager>();
                        string localCoverImagePath = resourceManager.GetResourceLocalPath(base.RecordDetail.CoverImageUri);
                        if (string.IsNullOrWhiteSpace(localCoverImagePath))
                        {
                            // If the cover is not cached locally, it is downloaded and its path is
                            // asked for again. If it is still empty, the cover is skipped.
                            resourceManager.DownloadResourceStream(base.RecordDetail.CoverImageUri);
                            localCoverImagePath = resourceManager.GetResourceLocalPath(base.RecordDetail.CoverImageUri);
                        }

                        if (!string.IsNullOrWhiteSpace(localCoverImagePath))
                        {
                            FileInfo fileInfo = new FileInfo(localCoverImagePath);
                            covImgSize = fileInfo.Length;
                            // We have to calculate the MD5 checksum of the cover image
                            using (ElvaRiaPackageUtil.CvCalculator calculator = new ElvaRiaPackageUtil.CvCalculator())
                                covImgChecksum = calculator.MD5CalcFile(localCoverImagePath).ToUpper();

                            covImgExt = Path.GetExtension(localCoverImagePath);
                            string targetImageCopy = IO.LongPath.Combine(targetFolder, string.Format("{0}{1}", covImgChecksum, covImgExt));
                            // File.Copy throws if a file with that name already exists. Like any
                            // cover failure, that lands in the catch below and is only logged.
                            File.Copy(localCoverImagePath, targetImageCopy);
                        }
                    }
                    catch (Exception ex)
                    {
                        // A cover problem never stops installation; the package is saved without
                        // the missing pieces.
                        this.GetService<IWriter>().Write(ex, string.Format("Failed to import cover image into working folder (Asset ID: {0}).",
                            base.RecordDetail.RemoteId), "{150D1416-ECEC-4D5D-8080-82DD4B0E84AD}");
                    }
                }
                #endregion

                this.CurrentProgress.Progress = 0.3;

                #region Install CLK..
                // Retrieve the asset detail enough to install CLK
                MasterVideoAsset assetInfo = this.GetService<ITransactionManager>().GetAssetDetails<MasterVideoAsset>(base.RecordDetail.RemoteId);

                // The asset details are fetched again here. Missing details or chapters stop the
                // install with a message asking for a service restart.
                if (assetInfo == null || assetInfo.Chapters == null)
                    throw new Exception(string.Format("No chapter metadata is available." +
                        "{0}{0}Please restart ElvaRia Publisher service and then try again.", System.Environment.NewLine));

                ClkPackage toSavePackage = new ClkPackage();
                toSavePackage.Title = assetInfo.Name;
                toSavePackage.Identifier = base.RecordDetail.ItemCode;
                toSavePackage.SeriesID = 0;     // There is no use for us now
                if (assetInfo.Series != null)
                    toSavePackage.Series = new CvSeries() { Name = assetInfo.Series.Name };
                if (!string.IsNullOrWhiteSpace(covImgChecksum))
                {
                    toSavePackage.CoverImage = new ClkPackage.AttachedFile()
                    {
                        Checksum = covImgChecksum,
                        Size = covImgSize,
                        Extension = covImgExt,
                    };
                }
                toSavePackage.Description = assetInfo.Description;
                TimeSpan timeSpan = TimeSpan.FromMilliseconds(assetInfo.Duration);
                // The milliseconds are formatted as H:MM:SS from the TimeSpan's hour, minute and
                // second parts. For example, 3723000 ms becomes 1:02:03.
                toSavePackage.Duration = string.Format("{0:0}:{1:00}:{2:00}", timeSpan.Hours, timeSpan.Minutes, timeSpan.Seconds);
                // No audience data maps to 0. Otherwise the audience list and country are turned
                // into a single value by the mapping helper.
                toSavePackage.IntendedAudienceValue = assetInfo.Audiences == null ? 0 :
                    MapMasterAudiencesToPublisherAudienceValue(assetInfo.Audiences.Data, assetInfo.CountryCode);
                toSavePackage.AudienceRatingID = MapMasterRatingToPublisherRating(assetInfo.Rating, assetInfo.CountryCode);
                toSavePackage.Country = assetInfo.CountryCode;
                toSavePackage.Distributor = assetInfo.Distributor?.Name;
                toSavePackage.Producer = assetInfo.Producer?.Name;
                toSavePackage.Publisher = assetInfo.Publisher?.Name;
                // ToString is called only when a production year is present; a missing year stays
                // null.
                toSavePackage.Year = assetInfo.ProductionYear == null ? null : assetInfo.ProductionYear.ToString();
                toSavePackage.Source = assetInfo.Channel?.Name;
                // An id that does not fit in Int32 is stored as 0 instead of overflowing in
                // Convert.ToInt32.
                toSavePackage.GlobalID = assetInfo.Id > Int32.MaxValue ? 0 : Convert.ToInt32(assetInfo.Id);

                // Tags
                if (assetInfo.Tags?.Data != null && assetInfo.Tags.Data.Count > 0)
                {
                    // Blank tag names are dropped and the others are trimmed before they are
                    // added.
                    foreach (ElvaRia.Library.Api.Client.Models.Tag currentTag in assetInfo.Tags.Data)
                    {
                        if (!string.IsNullOrWhiteSpace(currentTag.Name))
                        {
                            CvTag cvTag = new CvTag()
                            {
                                Name = currentTag.Name.Trim(),
                            };

                            toSavePackage.Tags.Add(cvTag);
                        }
                    }
                }

                // Chapters
                if (assetInfo.Chapters.Count > 0)
                {
                    // Chapter numbers are 0-based and follow the order of assetInfo.Chapters, the
                    // same order used for the downloads.
                    int chapCount = 0;
                    foreach (WPChapter currentChapter in assetInfo.Chapters)
                    {
                        ClkPackage.Chapter chapInfo = new ClkPackage.Chapter()
                        {
                            Title = string.IsNullOrWhiteSpace(currentChapter.Title) ? string.Empty : currentChapter.Title,
                            // Chapter duration value is greater than Int32, we have to convert (narrow) the value into smaller type...
                            Time = (int)currentChapter.Duration,
                            Checksum = currentChapter.Checksum,
                            // The video extension should be claimed as .mp4 rather than using the file's actual extension
                            // Because, we will encrypt the video file later...
                            Extension = ".mp4",
                            Number = chapCount++,
                        };

                        toSavePackage.Chapters.Add(chapInfo);
                    }
                }

                // Resources
                if (assetInfo.Resources != null && assetInfo.Resources.Count > 0)
                {
                    foreach (ElvaRia.Library.Api.Client.Models.Resource currentResource in assetInfo.Resources)
                    {
                        // This is the name VideoDownloader_DownloadFinished gave the resource: its
                        // id plus its extension. A resource that was skipped or never finished has
                        // no file here and is left out of the package.
                        string resourceFilePath = IO.LongPath.Combine(targetFolder, string.Format("{0}{1}", currentResource.Id, currentResource.Ext));
                        if (File.Exists(resourceFilePath))
                        {
                            // Calculate checksum and rename the file
                            string resourceChecksum = null;
                            // The resource is renamed to its upper-case MD5 plus its extension,
                            // and that new path is what the package records.
                            using (ElvaRiaPackageUtil.CvCalculator calculator = new ElvaRiaPackageUtil.CvCalculator())
                                resourceChecksum = calculator.MD5CalcFile(resourceFilePath).ToUpper();

                            string newResourcePath = IO.LongPath.Combine(targetFolder, string.Format("{0}{1}", resourceChecksum, currentResource.Ext));
                            File.Move(resourceFilePath, newResourcePath);

                            ClkPackage.Resource resInfo = new ClkPackage.Resource()
                            {
                                Title = currentResource.Title,
                                Checksum = resourceChecksum,
                                Extension = currentResource.Ext,
                                Number = currentResource.Order,
                                Path = newResourcePath,
                            };

                            toSavePackage.Resources.Add(resInfo);
                        }
                    }
                }
                #endregion

                // Cover, chapters, resources and tags are all set on the package at this point.
                this.CurrentProgress.Progress = 0.6;

                #region Insert subject data to local data store
                // Errors inside this call are logged rather than thrown, so a subject problem does
                // not stop the metadata save.
                this.AddContentSubjectToLocalDB();
                #endregion

                // The package is saved under the same base name as the work folder, together with
                // the record's message.
                this.GetService<IMediaStoreSharedManager>().
                    SaveAssetMetadataToShare(toSavePackage, this._xmlBaseUrlName, this.RecordDetail.Message);

                #region Signal Server
                // The acknowledgement is skipped when no record manager service is registered.
                IRecordManager recordManager = this.GetService<IRecordManager>();
                // In original app, update the working record status will display a pending notification message
                // and entry the process of InstallComplete step of downloading orders.
                if (recordManager != null)
                    recordManager.AcknowledgeDownloadStatus(base.RecordDetail);
                #endregion

                // Progress 1 with WorkComplete marks the end of the install stage, as opposed to
                // the WorkDone set by the download stage.
                this.CurrentProgress.Progress = 1;
                this.CurrentProgress.Status = ProcessStatus.WorkComplete;
                this.CurrentProgress.Message = "Content installed.";
            }
            catch (Exception ex)
            {
                // Cancellation is told apart from other failures only by the exception's message
                // text, compared without regard to case. Every failure is rethrown after the
                // status is set.
                if (string.Compare(ex.Message, "The CLK installation operation was cancelled by user", true) == 0)
                {
                    this.CurrentProgress.Status = ProcessStatus.PackagingCancelled;
                    this.CurrentProgress.Message = "Installation operation was cancelled.";
                }
                else
                {
                    this.CurrentProgress.Status = ProcessStatus.PackagingError;
                    this.CurrentProgress.Message = ex.Message;
                }

                throw;
            }
        }

        /// <summary>
        /// Add the the hosted collection content's subject info. to localdatastore
        /// </summary>
        private void AddContentSubjectToLocalDB()
        {
            // Links the asset to its subject in the local store. Each failure path logs and
            // returns without throwing.
            IWriter logWriter = this.GetService<IWriter>();
            ulong currAssetId = 0;
            try
            {
                // A remote id that is not a non-negative integer cannot be stored as an asset id,
                // so nothing is recorded.
                if (!ulong.TryParse(this.RecordDetail.RemoteId, out currAssetId))
                {
                    logWriter.Write(null, string.Format("Failed to parse the hosted collection content Id. Remote Asset ID: {0}",
                        this.RecordDetail.RemoteId), "{1AFC1B36-AFD5-412E-B779-B8BB743A17C1}");
                    return;
                }

                RecordTransaction recordTransaction = this.GetService<ITransactionManager>().GetTransaction(this.RecordDetail.RemoteId);
                // A subject is needed, so a missing transaction, a subject id of 0 or a blank
                // subject name ends the method quietly.
                if (recordTransaction == null || recordTransaction.SubjectId == 0 || string.IsNullOrWhiteSpace(recordTransaction.SubjectName))
                {
                    logWriter.Write(null, string.Format("The given hosted collection content has either no transaction or no subject. Asset ID: {0}",
                        currAssetId), "{C6693B42-A119-4544-BD1F-677FCCD404E6}");
                    return;
                }

                // The local store lives in the shared media store folder that also holds the work
                // folders.
                ValbeNix localDataStore = new ValbeNix(Path.Combine(base.BinaryDirPath, "Shared", ElvaRia.Components.CommonFolder.MediaStoreFolder.Instance.Path));
                ContentSubject contentSubject = null;
                // An existing subject is reused, so repeated installs of assets in the same
                // subject do not add duplicates.
                if (!localDataStore.SubjectExists(recordTransaction.SubjectId))
                {
                    contentSubject = localDataStore.AddSubject(new ContentSubject()
                    {
                        SubjectId = recordTransaction.SubjectId,
                        SubjectName = recordTransaction.SubjectName,
                    });
                }
                else
                    contentSubject = localDataStore.GetSubjectById(recordTransaction.SubjectId);

                // Save the content's subject info into the particular db for video, article..
                if (contentSubject != null && !localDataStore.AssetExists(currAssetId))
                {
                    // The asset is added only when a subject is available and the asset id is not
                    // already stored, so reinstalling the same asset adds nothing.
                    localDataStore.AddAsset(new Publisher.LiteDataStore.Models.ContentAsset()
                    {
                        AssetId = currAssetId,
                        Subject = contentSubject,
                    });
                }
            }
            catch (Exception ex)
            {
                // The id logged here is 0 if the failure came before the parse.
                logWriter.Write(ex, string.Format("An error occurred while adding hosted collection content's subject info to local data store. Asset ID: {0}",
                    currAssetId), "{2ACB6EEE-3BEE-4A71-B8C5-84255FCC436E}");
            }
        }
        #endregion

        #region APIs
        private void VideoDownloader_DownloadProgressChanged(object sender, System.Net.DownloadProgressChangedEventArgs e)
        {
            // The downloader's percentage becomes a fraction, so 45 becomes 0.45. Progress
            // restarts at 0 for each file.
            base.CurrentProgress.Progress = e.ProgressPercentage / 100.0;
        }

        private void VideoDownloader_DownloadStarted(object sender, EventArgs e)
        {
            try
            {
                // Each file starts at progress 0 with HandleBegin, so progress covers one file,
                // not the whole asset.
                base.CurrentProgress.Progress = 0.0;
                base.CurrentProgress.Status = ProcessStatus.HandleBegin;
                VideoDownloader downloader = (VideoDownloader)sender;
                // The message names the kind of file and its position, for example "Downloading
                // subtitle (2/5)". Resources use their own counter.
                switch (downloader.DownloadFileType)
                {
                    case FileType.Chapter:
                        base.CurrentProgress.Message = string.Format("Downloading chapter ({0}/{1})",
                                                                      downloader.CurrentTaskSequenceId,
                                                                      downloader.TotalTasks);
                        break;

                    case FileType.Subtitle:
                        base.CurrentProgress.Message = string.Format("Downloading subtitle ({0}/{1})",
                                                                      downloader.CurrentTaskSequenceId,
                                                                      downloader.TotalTasks);
                        break;

                    case FileType.Resource:
                        base.CurrentProgress.Message = string.Format("Downloading resource ({0}/{1})",
                                                                      downloader.CurrentTaskSequenceId,
                                                                      downloader.TotalTasks);
                        break;

                    default:
                        base.CurrentProgress.Message = string.Format("Downloading ({0}/{1})",
                                                                      downloader.CurrentTaskSequenceId,
                                                                      downloader.TotalTasks);
                        break;
                }
            }
            catch (Exception ex)
            {
                base.GetService<IWriter>().Write(ex, null, "{CC97C195-BF99-43CE-9F6F-E8DBF5BC9ED0}");
            }
        }

        private void VideoDownloader_DownloadFinished(object sender, EventArgs e)
        {
            try
            {
                VideoDownloader downloader = (VideoDownloader)sender;
                string savedPath = downloader.SavePath;
                // Only the .cvms extension is swapped. For example, ABC.cvms with extension .mp4
                // becomes ABC.mp4 in the same folder.
                string newPath = Path.ChangeExtension(savedPath, downloader.FileExtension);

                // An existing file at the final name is removed first, because File.Move throws
                // when the target exists.
                if (File.Exists(newPath))
                    File.Delete(newPath);

                File.Move(savedPath, newPath); // Rename the extension

                // Only chapter videos are checked and encrypted. Subtitles and resources stay as
                // downloaded.
                if (downloader.DownloadFileType == FileType.Chapter)
                {
                    // A missing video after the rename sets _currentException, which stops
                    // the chapter loop. An exception thrown for a video is recorded the same way.
                    if (!File.Exists(newPath))
                        _currentException = new Exception("The downloaded video cannot be found.");
                    else
                    {
                        // Encrypt the file once it's completed (for video file)
                        using (CvCrypto crypto = new CvCrypto())
                            crypto.EncryptFile(newPath);
                    }
                }
            }
            catch (Exception ex)
            {
                base.GetService<IWriter>().Write(ex, null, "{20B92BD2-083E-40E8-A9B8-1FE08878EAD7}");
                // A chapter failure here is recorded so the chapter loop stops after Execute
                // returns. Subtitle and resource failures are only logged.
                if (((VideoDownloader)sender).DownloadFileType == FileType.Chapter)
                    _currentException = ex;
            }
        }

        private void VideoDownloader_DownloadExceptionThrown(object sender, AsyncCompletedEventArgs e)
        {
            // The loop that called Execute reads this error once Execute returns and stops
            // downloading.
            _currentException = e.Error;
            base._currentDownloader = null;
        }

        private void VideoDownloader_DownloadCancelled(object sender, EventArgs e)
        {
            try
            {
                // The unfinished temporary file is deleted so that no partial .cvms remains in the
                // work folder.
                string savePath = ((VideoDownloader)sender).SavePath;
                if (File.Exists(savePath))
                    File.Delete(savePath);
            }
            catch (Exception ex)
            {
                base.GetService<IWriter>().Write(ex, null, "{F94D2319-1B4B-4653-A6B4-56B60599C347}");
            }
            finally
            {
                // Set in finally so the status shows the cancellation even when deleting the file
                // fails. The download loops read this status to stop.
                base.CurrentProgress.Status = ProcessStatus.DownloadCancelled;
                base.CurrentProgress.Message = string.Format("Download operation was cancelled.");
            }
        }
        #endregion
    }
}
