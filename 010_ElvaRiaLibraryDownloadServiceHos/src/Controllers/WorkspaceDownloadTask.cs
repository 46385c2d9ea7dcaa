/*
 * Downloads a workspace video asset, with each chapter's subtitle and the asset's resource files,
 * into a shared workspace folder, then builds and saves the package metadata that describes those
 * files. The protected overrides give the base task its naming, folder, download and install
 * steps. Each file is fetched by a new VideoDownloader whose events report back to this task. The
 * handlers and the download loops share only two things, _currentException and the Cancelled flag
 * in CurrentProgress.Status, so each loop checks both after every Execute call. Chapter or
 * resource failures and cancellation stop the download with an exception, while subtitle failures
 * are only logged.
 */
using ElvaRia.Components.CommonFolder;
using ElvaRia.Exchange.Components;
using ElvaRia.IO;
using ElvaRia.Library.Api.Client.Models;
using ElvaRia.Library.Api.Client.Models.WebPlayerApi;
using ElvaRia.MediaStore.Components;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Net.Download;
using ElvaRia.Workspace.Components;
using ElvaRiaPackageUtil;
using System;
using System.ComponentModel;
using System.IO;
using System.Net;


namespace ElvaRia.Library.DownloadService.Host.Controllers {

    internal class WorkspaceDownloadTask : BaseDownloadTask {

        /// <summary>
        /// Set on the first Dispose call; this class holds nothing else to release before it defers
        /// to the base.
        /// </summary>
        private bool disposed;
        /// <summary>
        /// Files are written under this extension while downloading and get their real extension
        /// only when a downloader reports completion, so a leftover .cvws file is one that never
        /// finished.
        /// </summary>
        private const string TEMP_DOWNLOAD_EXTENSION = ".cvws";
        /// <summary>
        /// Last error reported for the file being downloaded. The event handlers write it and the
        /// loops read it after Execute returns; each file attempt resets it to null first, so a
        /// stale error from an earlier file is not mistaken for a new one.
        /// </summary>
        private Exception _currentException;


        /// <summary>
        /// Picks a name that is not yet used in the shared workspace folder. Starting from
        /// RecordDetail.RemoteId, for example A1, it tries A1, then A1(1), then A1(2), and so on
        /// until one is free. The suffix is always added to the original id, never to the previous
        /// candidate, so names cannot grow into A1(1)(2).
        /// </summary>
        protected override string GetUniqueXmlNameWithoutExtension() {
            string originalXmlName = RecordDetail.RemoteId;
            string postfixXmlName = originalXmlName;

            // Creates the parent folder up front so the existence checks below run against a real
            // directory; it is the same parent that GetDownloadFolder uses.
            int tmpCounter = 0; string tmpWsParentFolder = LongPath.Combine(BinaryDirPath, "Shared", WorkspaceFolder.Instance.Path); if (!Directory.Exists(tmpWsParentFolder)) { Directory.CreateDirectory(tmpWsParentFolder); }
            while (true) {
                string tmpXmlFilePath = LongPath.Combine(tmpWsParentFolder, postfixXmlName);
                // A candidate is rejected if either the .xml file or a directory of the same name
                // exists.
                if (!System.IO.File.Exists(string.Format("{0}.xml", tmpXmlFilePath)) && !System.IO.Directory.Exists(tmpXmlFilePath)) {
                    return postfixXmlName;
                }
                postfixXmlName = string.Format("{0}({1})", originalXmlName, ++tmpCounter);
            }
        }

        protected override string GetDownloadFolder() {
            // Builds BinaryDirPath\Shared\<workspace path>\<_xmlBaseUrlName>.
            // Directory.CreateDirectory also creates any missing parents, and every temp and final
            // file of this task is written to the returned path.
            string folder = LongPath.Combine(BinaryDirPath, "Shared", WorkspaceFolder.Instance.Path, this._xmlBaseUrlName);
            if (!Directory.Exists(folder)) {
                Directory.CreateDirectory(folder);
            }
            return folder;
        }

        protected override void DownloadContent(string targetFolderPath) {
            DownloadWorkspaceContentFiles(targetFolderPath);
        }

        protected override void InstallContent(string targetFolderPath) {
            InstallWorkspaceContentMetaData(targetFolderPath);
        }

        /// <summary>
        /// Only records that disposal happened; the base call runs on every invocation, including
        /// the finalizer path with disposing false.
        /// </summary>
        protected override void Dispose(bool disposing) {
            if (!disposed) {
                disposed = true;
            }

            base.Dispose(disposing);
        }

        public WorkspaceDownloadTask(IServiceProvider parentProvider)
            : base(parentProvider) {
        }

        /// <summary>
        /// Runs when the object is collected without an explicit Dispose, passing false as the
        /// dispose pattern requires from a finalizer.
        /// </summary>
        ~WorkspaceDownloadTask() {
            Dispose(false);
        }

        /// <summary>
        /// Fetches every chapter video, each followed by its subtitle if one is listed, and then
        /// every resource. The asset must have at least one chapter and a resolution shared by all
        /// chapters, or nothing is downloaded and an exception is thrown. A chapter or resource
        /// that fails or is cancelled stops its loop, and the checks after that loop turn it into
        /// OperationCanceledException or a wrapped exception. A subtitle error is logged, its temp
        /// file is removed and the loop moves on.
        /// </summary>
        private void DownloadWorkspaceContentFiles(string targetFolder) {
            // Status values are flags combined with |, and the cancel and success checks below
            // test them bit by bit.
            CurrentProgress.Progress = 0.00;
            CurrentProgress.Status = ProcessStatus.Starting | ProcessStatus.Downloading;
            CurrentProgress.Message = "Download started.";

            RecordContent content = this.RecordDetail;
            MasterWorkspaceVideoAsset assetDetails = this.GetService<ITransactionManager>().GetAssetDetails<MasterWorkspaceVideoAsset>(content.RemoteId);

            if (assetDetails == null) {
                throw new Exception(string.Format("Failed to retrieve Workspace asset details (Asset ID: {0}).", content.RemoteId));
            }
            if (assetDetails.Chapters == null) {
                throw new Exception(string.Format("No chapter details is found for the given Workspace asset (Asset ID: {0}).", content.RemoteId));
            }
            if (assetDetails.Chapters.Count <= 0) {
                throw new Exception(string.Format("No chapter is found for the given Workspace asset (Asset ID: {0}).", content.RemoteId));
            }

            // One resolution is used for every chapter. None means no resolution is shared
            // by all chapters.
            DataLocations maxResolution = GetHighestOnlineResolution(assetDetails);
            if (maxResolution == DataLocations.None) {
                throw new Exception(string.Format("No common resolution is applied for all chapters (Asset ID: {0}).", content.RemoteId));
            }
            IWriter writer = this.GetService<IWriter>();
            writer.Write(null, string.Format("The video's highest Online resolution is {0} (Video Title: {1}; Tracking Code: {2})", maxResolution, assetDetails.Name, assetDetails.TrackingCode), "{AA494C29-4413-42A1-90F4-2C47281EBC1A}");

            // i is 1-based so it can be reported directly as CurrentTaskSequenceId, as in
            // "Downloading chapter (2/5)"; the list itself is indexed with i - 1.
            for (int i = 1; i <= assetDetails.Chapters.Count; ++i) {
                WPChapter currentChapter = assetDetails.Chapters[i - 1];
                try {
                    string chapterDownloadLink = GetDownloadLink(currentChapter, maxResolution);
                    if (string.IsNullOrWhiteSpace(chapterDownloadLink)) {
                        throw new Exception(string.Format("No download link is available (Chapter Checksum: {0}).", currentChapter.Checksum));
                    }

                    // The temp name is the chapter checksum plus .cvws. DownloadFinished later
                    // swaps in the extension that VideoUtility derives from the link, so ABC.cvws
                    // becomes ABC with that extension.
                    string localTempFileName = LongPath.Combine(targetFolder, string.Format("{0}{1}", currentChapter.Checksum, TEMP_DOWNLOAD_EXTENSION));

                    this._currentException = null;
                    if (this._currentDownloader != null) {
                        this._currentDownloader = null;
                    }
                    // Every file gets a new downloader with its own handlers. The field is cleared
                    // after Execute, which is why the handlers read the downloader from sender
                    // rather than from the field.
                    this._currentDownloader = new VideoDownloader(chapterDownloadLink, localTempFileName);
                    this._currentDownloader.Proxy = this._currentProxy;
                    this._currentDownloader.ConnectionTimeout = 60;
                    this._currentDownloader.FileExtension = VideoUtility.GetVideoFileExtension(chapterDownloadLink);
                    this._currentDownloader.DownloadFileType = FileType.Chapter;
                    // These two values are read back in VideoDownloader_DownloadStarted to build
                    // the "(n/total)" progress message.
                    this._currentDownloader.TotalTasks = assetDetails.Chapters.Count;
                    this._currentDownloader.CurrentTaskSequenceId = i;

                    this._currentDownloader.ProgressChanged += VideoDownloader_DownloadProgressChanged;
                    this._currentDownloader.DownloadStarted += VideoDownloader_DownloadStarted;
                    this._currentDownloader.DownloadFinished += VideoDownloader_DownloadFinished;
                    this._currentDownloader.DownloadExceptionThrown += VideoDownloader_DownloadExceptionThrown;
                    this._currentDownloader.DownloadCancelled += VideoDownloader_DownloadCancelled;

                    // After Execute returns, the outcome is read from the state the event handlers
                    // left behind, not from a return value.
                    this._currentDownloader.Execute();

                    this._currentDownloader = null;

                    // Cancellation is detected through the flags set by
                    // VideoDownloader_DownloadCancelled. Breaking here skips the remaining
                    // chapters, and the check after the loop raises the cancellation.
                    if ((this.CurrentProgress.Status & ProcessStatus.Downloading) > 0 && (this.CurrentProgress.Status & ProcessStatus.Cancelled) > 0) {
                        break;
                    }

                    // An error from DownloadExceptionThrown, or a chapter problem recorded by
                    // DownloadFinished, also stops the loop; it is turned into a failure after the
                    // loop.
                    if (this._currentException != null) {
                        break;
                    }
                }
                catch (Exception ex) {
                    // Exceptions thrown directly, such as a missing download link, mark the task
                    // failed and propagate at once, bypassing the post-loop checks.
                    this.CurrentProgress.Status = ProcessStatus.Failed | ProcessStatus.Downloading;
                    this.CurrentProgress.Message = string.Format("Download chapter failed. {0}", ex.Message);
                    throw;
                }

                // The subtitle block never rethrows, so a subtitle problem cannot fail the chapter
                // download.
                if (!string.IsNullOrWhiteSpace(currentChapter.SubTitle)) {
                    try {
                        // This uses the same temp name as the chapter. After a successful chapter
                        // download, that temp file has already been renamed by DownloadFinished,
                        // so the name is free again.
                        string localTempFileName = LongPath.Combine(targetFolder, string.Format("{0}{1}", currentChapter.Checksum, TEMP_DOWNLOAD_EXTENSION));

                        this._currentException = null;
                        if (this._currentDownloader != null) {
                            this._currentDownloader = null;
                        }
                        this._currentDownloader = new VideoDownloader(currentChapter.SubTitle, localTempFileName);
                        this._currentDownloader.Proxy = this._currentProxy;
                        this._currentDownloader.ConnectionTimeout = 60;
                        this._currentDownloader.FileExtension = GetSubtitleExtension(currentChapter.SubTitle);
                        this._currentDownloader.DownloadFileType = FileType.Subtitle;
                        this._currentDownloader.TotalTasks = assetDetails.Chapters.Count;
                        this._currentDownloader.CurrentTaskSequenceId = i;

                        this._currentDownloader.ProgressChanged += VideoDownloader_DownloadProgressChanged;
                        this._currentDownloader.DownloadStarted += VideoDownloader_DownloadStarted;
                        this._currentDownloader.DownloadFinished += VideoDownloader_DownloadFinished;
                        this._currentDownloader.DownloadExceptionThrown += VideoDownloader_DownloadExceptionThrown;
                        this._currentDownloader.DownloadCancelled += VideoDownloader_DownloadCancelled;

                        this._currentDownloader.Execute();

                        this._currentDownloader = null;

                        if ((this.CurrentProgress.Status & ProcessStatus.Downloading) > 0 && (this.CurrentProgress.Status & ProcessStatus.Cancelled) > 0) {
                            break;
                        }

                        if (this._currentException != null) {
                            // A 404 from the subtitle server is logged as a plain missing-subtitle
                            // note; any other error is logged with its exception.
                            if (this._currentException is WebException && ((WebException)this._currentException).Response is HttpWebResponse && ((HttpWebResponse)((WebException)this._currentException).Response).StatusCode == HttpStatusCode.NotFound) {
                                writer.Write(null, string.Format("The subtitle ({0}) cannot be found in remote server.", currentChapter.SubTitle), "{223D0F43-0670-4597-A308-C229905EC619}");
                            }
                            else {
                                writer.Write(this._currentException, string.Format("An error occurred while downloading the chapter subtitle from {0}.", currentChapter.SubTitle), "{02567C3D-817E-4EA2-B412-D4E3174A6E22}");
                            }
                            // Clearing the error keeps the post-loop check from failing the whole
                            // download because of a subtitle, and the partly written temp file is
                            // removed.
                            this._currentException = null;
                            DeleteFile(localTempFileName);
                        }
                    }
                    catch (Exception ex) {
                        writer.Write(ex, string.Format("Failed to download the subtitle from {0}.", currentChapter.SubTitle), "{071AD3D2-1697-4582-9998-F82B60E1A691}");
                    }
                }
            }

            // Cancellation is checked first, so if both a cancel and an error were recorded,
            // OperationCanceledException wins.
            if ((this.CurrentProgress.Status & ProcessStatus.Downloading) > 0 && (this.CurrentProgress.Status & ProcessStatus.Cancelled) > 0) {
                throw new OperationCanceledException("The download operation was cancelled by user");
            }
            if (this._currentException != null) {
                this.CurrentProgress.Status = ProcessStatus.Failed | ProcessStatus.Downloading;
                // The status message is filled in before throwing so the failure shows in
                // CurrentProgress, even though the thrown exception wraps the original.
                this.CurrentProgress.Message = ConvertExceptionToMessage(this._currentException, targetFolder);
                throw new Exception("Download chapter file exception.", this._currentException);
            }

            // Resources are optional; a null or empty list skips this phase and the download can
            // still succeed.
            if (assetDetails.Resources != null && assetDetails.Resources.Count > 0) {
                // This counter advances only after a resource finishes. A resource without a link
                // is skipped without advancing it, so the "(n/total)" message can stop short of
                // the total.
                int resourceSequenceId = 1;
                foreach (Resource currentResource in assetDetails.Resources) {
                    try {
                        string resourceDownloadLink = currentResource.FileUrl;
                        if (string.IsNullOrWhiteSpace(resourceDownloadLink)) {
                            // A missing link is logged and skipped here, whereas for a chapter it
                            // fails the download.
                            writer.Write(null, string.Format("No download link is available (Resource File Name: {0}).", currentResource.FileName), "{607C29B5-E4F8-4CCD-AA2A-4349A38D5F3F}");
                            continue;
                        }

                        // Named by resource id. DownloadFinished renames it to id plus Ext, which
                        // is exactly the path InstallWorkspaceContentMetaData looks for: 42.cvws
                        // becomes 42.pdf when Ext is .pdf.
                        string localTempFileName = LongPath.Combine(targetFolder, string.Format("{0}{1}", currentResource.Id, TEMP_DOWNLOAD_EXTENSION));

                        this._currentException = null;
                        if (this._currentDownloader != null) {
                            this._currentDownloader = null;
                        }
                        this._currentDownloader = new VideoDownloader(resourceDownloadLink, localTempFileName);
                        this._currentDownloader.Proxy = this._currentProxy;
                        this._currentDownloader.ConnectionTimeout = 60;
                        this._currentDownloader.FileExtension = currentResource.Ext;
                        this._currentDownloader.DownloadFileType = FileType.Resource;
                        this._currentDownloader.TotalTasks = assetDetails.Resources.Count;
                        this._currentDownloader.CurrentTaskSequenceId = resourceSequenceId;

                        this._currentDownloader.ProgressChanged += VideoDownloader_DownloadProgressChanged;
                        this._currentDownloader.DownloadStarted += VideoDownloader_DownloadStarted;
                        this._currentDownloader.DownloadFinished += VideoDownloader_DownloadFinished;
                        this._currentDownloader.DownloadExceptionThrown += VideoDownloader_DownloadExceptionThrown;
                        this._currentDownloader.DownloadCancelled += VideoDownloader_DownloadCancelled;

                        this._currentDownloader.Execute();

                        this._currentDownloader = null;

                        if ((this.CurrentProgress.Status & ProcessStatus.Downloading) > 0 && (this.CurrentProgress.Status & ProcessStatus.Cancelled) > 0) {
                            break;
                        }

                        if (this._currentException != null) {
                            break;
                        }

                        ++resourceSequenceId;
                    }
                    catch (Exception ex) {
                        this.CurrentProgress.Status = ProcessStatus.Failed | ProcessStatus.Downloading;
                        this.CurrentProgress.Message = string.Format("Download resource failed. {0}", ex.Message);
                        throw;
                    }
                }

                // Same cancel-then-error order as after the chapter loop.
                if ((this.CurrentProgress.Status & ProcessStatus.Downloading) > 0 && (this.CurrentProgress.Status & ProcessStatus.Cancelled) > 0) {
                    throw new OperationCanceledException("The download operation was cancelled by user");
                }
                if (this._currentException != null) {
                    this.CurrentProgress.Status = ProcessStatus.Failed | ProcessStatus.Downloading;
                    this.CurrentProgress.Message = ConvertExceptionToMessage(this._currentException, targetFolder);
                    throw new Exception("Download resource file exception.", this._currentException);
                }
            }

            // Reached only when no chapter or started resource ended in an error or a
            // cancellation.
            this.CurrentProgress.Status = ProcessStatus.Downloading | ProcessStatus.Succeeded;
            this.CurrentProgress.Message = "Download completed.";

            this.CurrentProgress.Progress = 1.00;
        }

        /// <summary>
        /// Builds a ClkPackage from freshly fetched asset details and the files in targetFolder,
        /// saves it through IWorkspaceContentManager, then acknowledges the record. The cover image
        /// is copied, and resource files are renamed, to their uppercase MD5 checksum; chapter
        /// files are already named by Checksum. Progress moves from 0 to 0.30 after the cover, 0.60
        /// before saving and 1.00 when done. Any exception marks the task cancelled or failed,
        /// depending on its message, and is rethrown.
        /// </summary>
        private void InstallWorkspaceContentMetaData(string targetFolder) {
            string coverImageChecksum = null;
            long coverImageSize = 0;
            // Default extension, replaced by the cached file's extension once a cover file is
            // found.
            string coverImageExtension = ".jpg";
            try {
                CurrentProgress.Progress = 0.00;
                CurrentProgress.Status = ProcessStatus.Running | ProcessStatus.Installing;
                CurrentProgress.Message = "Installing content...";

                IWriter service = this.GetService<IWriter>();
                if (this.RecordDetail.CoverImageUri != null) {
                    // Cover image //
                    try {
                        IResourceManager resourceManager = this.GetService<IResourceManager>();
                        // Looks in the local resource cache first and downloads only on a miss,
                        // then asks for the path again. An empty path after that leaves the
                        // package without a cover.
                        string rawImagePath = resourceManager.GetResourceLocalPath(this.RecordDetail.CoverImageUri);
                        if (string.IsNullOrWhiteSpace(rawImagePath)) {
                            resourceManager.DownloadResourceStream(this.RecordDetail.CoverImageUri);
                            rawImagePath = resourceManager.GetResourceLocalPath(this.RecordDetail.CoverImageUri);
                        }

                        if (!string.IsNullOrWhiteSpace(rawImagePath)) {
                            FileInfo fileInfo = new FileInfo(rawImagePath);
                            coverImageSize = fileInfo.Length;
                            using (CvCalculator calc = new CvCalculator()) {
                                // The uppercase MD5 of the file becomes both its new file name and
                                // the checksum recorded in the metadata.
                                coverImageChecksum = calc.MD5CalcFile(rawImagePath).ToUpper();
                            }
                            coverImageExtension = System.IO.Path.GetExtension(rawImagePath);

                            string newImagePath = LongPath.Combine(targetFolder, string.Format("{0}{1}", coverImageChecksum, coverImageExtension));
                            // File.Copy without overwrite throws if the target already exists.
                            // Like any other cover error, that is only logged, and because
                            // coverImageChecksum is already set by then, the package still lists
                            // the cover.
                            System.IO.File.Copy(rawImagePath, newImagePath);
                        }
                    }
                    catch (Exception ex) {
                        service.Write(ex, string.Format("Failed to import cover image into working folder (Asset ID: {0}).", this.RecordDetail.RemoteId), "{2E8D4B14-7C2C-42F0-86DF-E41BA35B8FD4}");
                    }
                }
                else {
                    service.Write(null, string.Format("No cover image is available (Asset ID: {0}).", this.RecordDetail.RemoteId), "{0B47CA80-E94D-4F41-88D1-9E74C55B44F5}");
                }

                CurrentProgress.Progress = 0.30;

                // Metadata //
                MasterWorkspaceVideoAsset assetDetails = this.GetService<ITransactionManager>().GetAssetDetails<MasterWorkspaceVideoAsset>(this.RecordDetail.RemoteId);
                // Details are fetched again rather than reused from the download step; a null
                // result or a missing chapter list aborts the install.
                if (assetDetails?.Chapters == null) {
                    throw new Exception(string.Format("No chapter metadata is available.{0}{1}Please restart ElvaRia Publisher service and then try again.", Environment.NewLine, Environment.NewLine));
                }

                // Converted to local time once and reused for both DateBroadcast and the fallback
                // year.
                DateTime? dateBroadcast = assetDetails.DateBroadcast?.ToLocalTime();
                ClkPackage metadata = new ClkPackage();
                metadata.Title = assetDetails.Name;
                metadata.SeriesID = 0;
                if (assetDetails.Series != null) {
                    metadata.Series = new CvSeries { Name = assetDetails.Series.Name };
                }
                if (!string.IsNullOrWhiteSpace(coverImageChecksum)) {
                    metadata.CoverImage = new ClkPackage.AttachedFile { Checksum = coverImageChecksum, Size = coverImageSize, Extension = coverImageExtension };
                }
                metadata.Description = assetDetails.Description;
                TimeSpan duration = TimeSpan.FromMilliseconds(assetDetails.Duration);
                // Duration is in milliseconds and formatted as H:MM:SS from the TimeSpan parts, so
                // 3,725,000 ms gives 1:02:05.
                metadata.Duration = string.Format("{0:0}:{1:00}:{2:00}", duration.Hours, duration.Minutes, duration.Seconds);
                // With no audience data the value is 0; otherwise the data is mapped together with
                // the country code.
                metadata.IntendedAudienceValue = assetDetails.Audiences == null ? 0 : MapMasterAudiencesToPublisherAudienceValue(assetDetails.Audiences.Data, assetDetails.CountryCode);
                metadata.AudienceRatingID = MapMasterRatingToPublisherRating(assetDetails.Rating, assetDetails.CountryCode);
                metadata.Country = assetDetails.CountryCode;
                metadata.Distributor = assetDetails.Distributor?.Name;
                metadata.Producer = assetDetails.Producer?.Name;
                // Prefers ProductionYear, then the year of the local broadcast date, and is null
                // if neither is present.
                metadata.Year = (assetDetails.ProductionYear == null ? (dateBroadcast == null ? null : dateBroadcast.Value.Year.ToString()) : assetDetails.ProductionYear.ToString());
                metadata.Source = assetDetails.Channel?.Name;
                metadata.DateBroadcast = dateBroadcast;
                if (assetDetails.Tags?.Data != null && assetDetails.Tags.Data.Count > 0) {
                    foreach (Tag item in assetDetails.Tags.Data) {
                        // Blank tag names are dropped and the rest are trimmed.
                        if (!string.IsNullOrWhiteSpace(item.Name)) {
                            CvTag tag = new CvTag { Name = item.Name.Trim() };
                            metadata.Tags.Add(tag);
                        }
                    }
                }
                if (assetDetails.Chapters.Count > 0) {
                    int i = 0;
                    foreach (WPChapter item in assetDetails.Chapters) {
                        // Chapters are numbered from 0 in list order, and Time is the chapter
                        // Duration cast to int.
                        ClkPackage.Chapter chapter = new ClkPackage.Chapter {
                            Title = (string.IsNullOrWhiteSpace(item.Title) ? string.Empty : item.Title),
                            Time = (int)item.Duration,
                            Checksum = item.Checksum,
                            Extension = ".mp4",
                            Number = i++
                        };
                        metadata.Chapters.Add(chapter);
                    }
                }
                if (assetDetails.Resources != null && assetDetails.Resources.Count > 0) {
                    foreach (Resource item in assetDetails.Resources) {
                        // This path matches the name DownloadFinished gave the resource. Resources
                        // that were skipped or never finished have no such file and are left out
                        // of the package.
                        string rawFilePath = LongPath.Combine(targetFolder, string.Format("{0}{1}", item.Id, item.Ext));
                        if (System.IO.File.Exists(rawFilePath)) {
                            string fileChecksum = null;
                            using (CvCalculator calc = new CvCalculator()) {
                                fileChecksum = calc.MD5CalcFile(rawFilePath).ToUpper();
                            }
                            string newFilePath = LongPath.Combine(targetFolder, string.Format("{0}{1}", fileChecksum, item.Ext));
                            // The file is moved, not copied, to its checksum name. File.Move
                            // throws if that name already exists, and the exception fails the
                            // whole install through the catch below.
                            System.IO.File.Move(rawFilePath, newFilePath);
                            // Number comes from the server's Order value, not from the position in
                            // this loop.
                            ClkPackage.Resource resource = new ClkPackage.Resource {
                                Title = item.Title,
                                Checksum = fileChecksum,
                                Extension = item.Ext,
                                Number = item.Order,
                                Path = newFilePath
                            };
                            metadata.Resources.Add(resource);
                        }
                    }
                }

                CurrentProgress.Progress = 0.60;
                // The metadata is saved under _xmlBaseUrlName, the same name as the download
                // folder, together with the record's Message.
                this.GetService<IWorkspaceContentManager>().SaveAssetMetadataToShare(metadata, this._xmlBaseUrlName, this.RecordDetail.Message);
                IRecordManager recordManager = this.GetService<IRecordManager>();
                // Acknowledgment is skipped when no IRecordManager is available.
                if (recordManager != null) {
                    recordManager.AcknowledgeDownloadStatus(RecordDetail);
                }

                CurrentProgress.Progress = 1.00;
                CurrentProgress.Status = ProcessStatus.Succeeded | ProcessStatus.Installing;
                CurrentProgress.Message = "Content installed.";
            }
            catch (Exception ex) {
                // Cancellation is recognised only by this exact message, compared
                // case-insensitively; every other exception is reported as a failure with its own
                // message. The bare throw keeps the original stack trace.
                if (string.Compare(ex.Message, "The CLK installation operation was cancelled by user", true) == 0) {
                    CurrentProgress.Status = ProcessStatus.Installing | ProcessStatus.Cancelled;
                    CurrentProgress.Message = "Installation operation was cancelled.";
                }
                else {
                    CurrentProgress.Status = ProcessStatus.Installing | ProcessStatus.Failed;
                    CurrentProgress.Message = ex.Message;
                }
                throw;
            }
        }

        private void VideoDownloader_DownloadProgressChanged(object sender, System.Net.DownloadProgressChangedEventArgs e) {
            // ProgressPercentage runs from 0 to 100 and is scaled to the 0.0 to 1.0 range
            // CurrentProgress uses, so 45 becomes 0.45. Progress is per file and restarts with
            // each download.
            this.CurrentProgress.Progress = e.ProgressPercentage / 100.00;
        }

        /// <summary>
        /// Resets progress for the new file and builds the "(n/total)" message from the sequence
        /// values set before Execute. Errors are only logged, so a message problem cannot break the
        /// download.
        /// </summary>
        private void VideoDownloader_DownloadStarted(object sender, EventArgs e) {
            try {
                this.CurrentProgress.Progress = 0;
                this.CurrentProgress.Status = ProcessStatus.Running | ProcessStatus.Downloading;

                VideoDownloader downloader = (VideoDownloader)sender;
                switch (downloader.DownloadFileType) {
                    case FileType.Chapter:
                        this.CurrentProgress.Message = string.Format("Downloading chapter ({0}/{1})", downloader.CurrentTaskSequenceId, downloader.TotalTasks);
                        break;
                    case FileType.Subtitle:
                        this.CurrentProgress.Message = string.Format("Downloading subtitle ({0}/{1})", downloader.CurrentTaskSequenceId, downloader.TotalTasks);
                        break;
                    case FileType.Resource:
                        this.CurrentProgress.Message = string.Format("Downloading resource ({0}/{1})", downloader.CurrentTaskSequenceId, downloader.TotalTasks);
                        break;
                    default:
                        this.CurrentProgress.Message = string.Format("Downloading ({0}/{1})", downloader.CurrentTaskSequenceId, downloader.TotalTasks);
                        break;
                }
            }
            catch (Exception ex) {
                this.GetService<IWriter>().Write(ex, null, "{951CD853-E773-44E5-9AFC-6A747ED06B04}");
            }
        }

        /// <summary>
        /// Turns the finished temp file into its final name, then encrypts it in place with
        /// CvCrypto if it is a chapter video. Only chapter problems are recorded in
        /// _currentException, so finish errors for subtitles and resources are logged without
        /// stopping the download.
        /// </summary>
        private void VideoDownloader_DownloadFinished(object sender, EventArgs e) {
            try {
                VideoDownloader downloader = (VideoDownloader)sender;

                string savedPath = downloader.SavePath;
                // Swaps only the extension, so ABC.cvws with FileExtension .mp4 becomes ABC.mp4 in
                // the same folder.
                string cvFilePath = System.IO.Path.ChangeExtension(savedPath, downloader.FileExtension);

                // An older file with the final name is removed first because File.Move will not
                // overwrite.
                if (System.IO.File.Exists(cvFilePath)) {
                    System.IO.File.Delete(cvFilePath);
                }
                System.IO.File.Move(savedPath, cvFilePath);

                if (downloader.DownloadFileType == FileType.Chapter) {
                    // A missing file after the move is recorded as a chapter error, so the chapter
                    // loop stops and fails the download.
                    if (!System.IO.File.Exists(cvFilePath)) {
                        this._currentException = new Exception("The downloaded video cannot be found.");
                    }
                    else {
                        using (CvCrypto crypto = new CvCrypto()) {
                            crypto.EncryptFile(cvFilePath);
                        }
                    }
                }
            }
            catch (Exception ex) {
                this.GetService<IWriter>().Write(ex, null, "{C90EF21D-57CD-42A3-ABE5-A6B8BF34503D}");
                if ((sender as VideoDownloader)?.DownloadFileType == FileType.Chapter) {
                    this._currentException = ex;
                }
            }
        }

        /// <summary>
        /// Records the error for the loop to act on and drops the field reference; the loop also
        /// clears the field after Execute.
        /// </summary>
        private void VideoDownloader_DownloadExceptionThrown(object sender, AsyncCompletedEventArgs e) {
            this._currentException = e.Error;
            this._currentDownloader = null;
        }

        /// <summary>
        /// Deletes the partial temp file. The finally block sets the Downloading and Cancelled
        /// flags even if the deletion fails, and every loop checks those flags after Execute.
        /// </summary>
        private void VideoDownloader_DownloadCancelled(object sender, EventArgs e) {
            try {
                VideoDownloader downloader = (VideoDownloader)sender;

                string savedPath = downloader.SavePath;

                if (System.IO.File.Exists(savedPath)) {
                    System.IO.File.Delete(savedPath);
                }
            }
            catch (Exception ex) {
                this.GetService<IWriter>().Write(ex, null, "{F4494125-F29E-4B23-BE00-0A7A00E5ECCB}");
            }
            finally {
                this.CurrentProgress.Status = ProcessStatus.Downloading | ProcessStatus.Cancelled;
                this.CurrentProgress.Message = string.Format("Download operation was cancelled.");
            }
        }
    }
}
