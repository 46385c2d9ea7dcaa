/*
 * Downloads the chapter videos, subtitles and attached resource files of an Exchange asset into a
 * per-asset folder under the shared exchange directory, then builds a package description from the
 * asset's metadata and saves it to the share. The base class hooks for the unique name, download
 * folder, download step and install step route into the two region methods below. The download
 * loops and the downloader event handlers share two fields: `_currentDownloader` holds the active
 * downloader, and `_currentException` holds the error of the current file, which the loops check
 * after each `Execute`. Each step reports status, message and a 0–1 progress value through
 * `CurrentProgress`. The install step reads the resource files that the finished handler left
 * named as resource Id plus extension, and renames them by checksum.
 */
extern alias CVPackage;

namespace ElvaRia.Library.DownloadService.Host.Controllers
{
    using System;
    using System.ComponentModel;
    using System.IO;
    using System.Net;
    using ElvaRia.Components;
    using ElvaRia.IO;
    using ElvaRia.Library.Api.Client.Models;
    using ElvaRia.Library.Api.Client.Models.WebPlayerApi;
    using ElvaRia.Upload.Components;
    using ElvaRia.Upload.Components.Controller.Database;
    using ElvaRia.Upload.Components.Net.Download;

    internal class ExchangeDownloadTask : BaseDownloadTask
    {
        /// <summary>
        /// Set on the first `Dispose` call; nothing else in this class reads it, and all real
        /// cleanup is left to the base `Dispose`.
        /// </summary>
        private bool disposed;

        /// <summary>
        /// Suffix of every in-progress download; the finished handler swaps it for the file's real
        /// extension, so a leftover `.cvex` file marks a download that never completed.
        /// </summary>
        private const string TEMP_DOWNLOAD_EXTENSION = ".cvex";

        /// <summary>
        /// Error slot for the file being downloaded. It is cleared before each download and set by
        /// the exception and finished handlers, and the loops read it to decide whether to stop or
        /// to treat a subtitle failure as non-fatal.
        /// </summary>
        private Exception _currentException;

        /// <summary>
        /// Finds the first name, starting from the record's remote Id, for which neither a
        /// `&lt;name&gt;.xml` file nor a `&lt;name&gt;` folder exists in the shared exchange
        /// folder, so a new package never overwrites an existing one.
        /// </summary>
        protected override string GetUniqueXmlNameWithoutExtension()
        {
            var name = RecordDetail.RemoteId;
            var newName = name;
            var iIndex = 0;
            // The shared exchange folder sits under the binary directory's `Shared` subfolder and
            // is created if missing, so the existence probes below run against a real directory.
            var shareFolder = LongPath.Combine(BinaryDirPath, "Shared", Components.CommonFolder.ExchangeFolder.Instance.Path);
            if (!Directory.Exists(shareFolder))
            {
                Directory.CreateDirectory(shareFolder);
            }
            // Loops until a free name is found; each pass adds one to the counter, so the loop
            // ends once the name is free.
            while (true)
            {
                var checkXmlFullPath = LongPath.Combine(shareFolder, newName);
                if (!File.Exists(string.Format("{0}.xml", checkXmlFullPath)) && !Directory.Exists(checkXmlFullPath))
                {
                    //Get XML file name without extension
                    return newName;
                }
                // Example: for remote Id "123", when `123.xml` exists the next candidate is
                // "123(1)", then "123(2)", always built from the original Id rather than the last
                // candidate.
                newName = string.Format("{0}({1})", name, ++iIndex);
            }
        }

        /// <summary>
        /// Builds the working folder from the same shared exchange path the name search probes,
        /// with `_xmlBaseUrlName` as the last segment, and creates it so downloaders can write
        /// their temp files straight away.
        /// </summary>
        protected override string GetDownloadFolder()
        {
            var downloadDir = LongPath.Combine(BinaryDirPath, "Shared", Components.CommonFolder.ExchangeFolder.Instance.Path, _xmlBaseUrlName);
            if (!Directory.Exists(downloadDir))
            {
                Directory.CreateDirectory(downloadDir);
            }

            return downloadDir;
        }

        /// <summary>
        /// Base hook for the download phase; all work is in `DownloadExchangeContentFiles`.
        /// </summary>
        protected override void DownloadContent(string targetFolderPath)
        {
            DownloadExchangeContentFiles(targetFolderPath);
        }

        /// <summary>
        /// Base hook for the install phase; all work is in `InstallExchangeContentMetaData`.
        /// </summary>
        protected override void InstallContent(string targetFolderPath)
        {
            InstallExchangeContentMetaData(targetFolderPath);
        }

        /// <summary>
        /// Only flips the local flag before passing control to the base, which does the actual
        /// disposal.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                this.disposed = true;
            }

            base.Dispose(disposing);
        }

        #region Constructor(s) & Destructor

        public ExchangeDownloadTask(IServiceProvider parentProvider)
            : base(parentProvider)
        {
        }
 
        /// <summary>
        /// Finalizer path: calls `Dispose(false)` so the base class can tell it is not running from
        /// an explicit `Dispose` call.
        /// </summary>
        ~ExchangeDownloadTask()
        {
            this.Dispose(false);
        }

        #endregion /Constructor(s) & Destructor

        #region Download Exchange Content Functions

        /// <summary>
        /// Downloads every chapter video in order, then its optional subtitle, then every resource
        /// file, into `targetFolder`. Chapter and resource errors end the run with an exception,
        /// subtitle errors are only logged, and a user cancel ends it with
        /// `OperationCanceledException`.
        /// </summary>
        private void DownloadExchangeContentFiles(string targetFolder)
        {
            (CurrentProgress).Progress = 0;
            (CurrentProgress).Status = ProcessStatus.QuequeItemDownloading;
            (CurrentProgress).Message = "Download started.";

            // The record's remote Id must parse as a non-zero unsigned number before any network
            // work starts.
            var recordContent = RecordDetail;
            ulong assetId;
            if (!ulong.TryParse(recordContent.RemoteId, out assetId))
            {
                throw new ArgumentException("Invalid asset ID is found in Exchange content.");
            }

            // A `ulong` can't be negative, so this check only rejects a parsed value of 0, which
            // is reported as an empty Id.
            if (assetId <= 0)
            {
                throw new ArgumentException("Empty asset ID is found in Exchange content.");
            }

            // Asset details are looked up by tracking code, not by the parsed asset Id; a missing
            // asset, a null chapter list or an empty chapter list each abort with their own
            // message.
            var masterVideoAsset = this.GetService<ITransactionManager>().GetAssetDetailsByTrackingCode<MasterVideoAsset>(recordContent.TrackingCode);
            if (masterVideoAsset == null)
            {
                throw new Exception(string.Format("Failed to retrieve Exchange asset details (Asset ID: {0}).", recordContent.RemoteId));
            }

            if (masterVideoAsset.Chapters == null)
            {
                throw new Exception(string.Format("No chapter details is found for the given Exchange asset (Asset ID: {0}).", recordContent.RemoteId));
            }

            if (masterVideoAsset.Chapters.Count <= 0)
            {
                throw new Exception(string.Format("No chapter is found for the given Exchange asset (Asset ID: {0}).", recordContent.RemoteId));
            }

            // One resolution is chosen for the whole asset, and a result of `None` aborts the
            // download, so every chapter is fetched at the same resolution.
            var highestResolution = GetHighestOnlineResolution(masterVideoAsset);
            if (highestResolution == DataLocations.None)
            {
                throw new Exception(string.Format("No common resolution is applied for all chapters (Asset ID: {0}).", recordContent.RemoteId));
            }

            var writer = this.GetService<IWriter>();
            // Logs the chosen resolution with the video title and tracking code.
            writer.Write(null, string.Format("The video's highest Online resolution is {0} (Video Title: {1}; Tracking Code: {2})", highestResolution, masterVideoAsset.Name, masterVideoAsset.TrackingCode), "{CFCE6928-D3CF-49F9-8B1C-497E7BF9E3AF}");

            // The index is 1-based and, with the total, feeds the "Downloading chapter (n/total)"
            // progress text set in the started handler.
            var chapterSequenceIndex = 1;
            var totalOperationCount = masterVideoAsset.Chapters.Count;
            foreach (WPChapter chapter in masterVideoAsset.Chapters)
            {
                #region Download Video File

                try
                {
                    // A chapter without a link for the chosen resolution throws here; the catch
                    // below sets the error status and rethrows, so the whole download fails.
                    var downloadLink = GetDownloadLink(chapter, highestResolution);
                    if (string.IsNullOrWhiteSpace(downloadLink))
                    {
                        throw new Exception(string.Format("No download link is available (Chapter Checksum: {0}).", chapter.Checksum));
                    }

                    // The temp file is named after the chapter checksum, for example
                    // `ABC123.cvex`; the finished handler later renames it to the chapter's real
                    // extension.
                    var tempDownloadFilePath = LongPath.Combine(targetFolder, string.Format("{0}{1}", chapter.Checksum, TEMP_DOWNLOAD_EXTENSION));
                    // Cleared before each file so an error left from an earlier file can't stop
                    // this one.
                    _currentException = null;

                   
                        if (_currentDownloader != null)
                        {
                            _currentDownloader = null;
                        }

                        // Each file gets a fresh downloader with a 60-second connection timeout,
                        // the shared proxy, and a file type that tells the event handlers whether
                        // to encrypt the result and how to word the progress message.
                        _currentDownloader = new VideoDownloader(downloadLink, tempDownloadFilePath)
                        {
                            Proxy = _currentProxy,
                            ConnectionTimeout = 60,
                            FileExtension = VideoUtility.GetVideoFileExtension(downloadLink),
                            DownloadFileType = FileType.Chapter,
                            TotalTasks = totalOperationCount,
                            CurrentTaskSequenceId = chapterSequenceIndex
                        };

                        // All five handlers are attached before `Execute`, so progress,
                        // completion, errors and cancellation of this file update
                        // `CurrentProgress` and `_currentException`.
                        _currentDownloader.ProgressChanged += VideoDownloader_DownloadProgressChanged;
                        _currentDownloader.DownloadStarted += VideoDownloader_DownloadStarted;
                        _currentDownloader.DownloadFinished += VideoDownloader_DownloadFinished;
                        _currentDownloader.DownloadExceptionThrown += VideoDownloader_DownloadExceptionThrown;
                        _currentDownloader.DownloadCancelled += VideoDownloader_DownloadCancelled;
                        // After `Execute` returns, the field is cleared and the loop checks the
                        // cancel flags and the error slot before moving on.
                        _currentDownloader.Execute();
                        _currentDownloader = null;

                    //If download operation is cancelled
                    if ((CurrentProgress.Status & ProcessStatus.QueueItemForceToStop) > 0 && (CurrentProgress.Status & ProcessStatus.QueueItemForceCancel) > 0)
                    {
                        break;
                    }
                    // A chapter failure reported through the exception handler stops the chapter
                    // loop; the check after the loop then turns it into a thrown exception.
                    if (_currentException != null)
                    {
                        break;
                    }
                }
                catch (Exception ex)
                {
                    // Errors thrown directly inside this block, as opposed to those reported by
                    // events, mark the item as failed and end the whole download at once.
                    CurrentProgress.Status = ProcessStatus.QuequeItemError;
                    CurrentProgress.Message = string.Format("Download chapter failed. {0}", ex.Message);
                    throw;
                }

                #endregion /Download Video File

                #region Download Video Subtitle File

                // Subtitles are optional and are fetched only when the chapter names a subtitle
                // URL.
                if (!string.IsNullOrWhiteSpace(chapter.SubTitle))
                {
                    try
                    {
                        // This is the same temp name as the chapter's. It is free again because
                        // the finished handler has already renamed the chapter file to its final
                        // extension.
                        var tempSubtitleDownloadFilePath = LongPath.Combine(targetFolder, string.Format("{0}{1}", chapter.Checksum, TEMP_DOWNLOAD_EXTENSION));
                        _currentException = null;
                        if (_currentDownloader != null)
                        {
                            _currentDownloader = null;
                        }

                         _currentDownloader = new VideoDownloader(chapter.SubTitle, tempSubtitleDownloadFilePath)
                         {
                                Proxy = _currentProxy,
                                ConnectionTimeout = 60,
                                FileExtension = GetSubtitleExtension(chapter.SubTitle),
                                DownloadFileType = FileType.Subtitle,
                                TotalTasks = totalOperationCount,
                                CurrentTaskSequenceId = chapterSequenceIndex
                          };
                        _currentDownloader.ProgressChanged += VideoDownloader_DownloadProgressChanged;
                        _currentDownloader.DownloadStarted += VideoDownloader_DownloadStarted;
                        _currentDownloader.DownloadFinished += VideoDownloader_DownloadFinished;
                        _currentDownloader.DownloadExceptionThrown += VideoDownloader_DownloadExceptionThrown;
                        _currentDownloader.DownloadCancelled += VideoDownloader_DownloadCancelled;
                        _currentDownloader.Execute();
                        _currentDownloader = null;

                        //If download operation is cancelled
                        if ((CurrentProgress.Status & ProcessStatus.QueueItemForceToStop) > 0 && (CurrentProgress.Status & ProcessStatus.QueueItemForceCancel) > 0)
                        {
                            break;
                        }

                        // A subtitle error doesn't fail the asset. A 404 is logged as a missing
                        // subtitle, any other error is logged with its exception, and then the
                        // slot is cleared and the partial file removed.
                        if (_currentException != null)
                        {
                            // The status code is read through the `WebException` response, so only
                            // HTTP 404 takes the short "cannot be found" log path.
                            if (_currentException is WebException && (((WebException)_currentException).Response as HttpWebResponse)?.StatusCode == HttpStatusCode.NotFound)
                            {
                                writer.Write(null, string.Format("The subtitle ({0}) cannot be found in remote server.", chapter.SubTitle), "{183D56BB-60E9-4FBF-B08C-73226283654B}");
                            }
                            else
                            {
                                writer.Write(_currentException, string.Format("An error occurred while downloading the chapter subtitle from {0}.", chapter.SubTitle), "{BB1188BE-38FD-4A8D-B79F-3384A96E8A76}");
                            }

                            // Clearing here keeps a subtitle failure from triggering the
                            // chapter-error check after the loop.
                            _currentException = null;
                            DeleteFile(tempSubtitleDownloadFilePath);
                        }
                    }
                    catch (Exception ex)
                    {
                        // Exceptions thrown directly while setting up or running the subtitle
                        // download are also only logged, so the chapter loop continues.
                        writer.Write(ex, string.Format("Failed to download the subtitle from {0}.", chapter.SubTitle), "{C5A891E2-5D5B-4C7B-B38F-4B1655B8F0BE}");
                    }
                }

                #endregion /Download Video Subtitle File

                // Moves to the next chapter number only after both the video and its subtitle are
                // handled; a `break` above skips this.
                chapterSequenceIndex++;
            }

            //If download operation is cancelled
            if ((CurrentProgress.Status & ProcessStatus.QueueItemForceToStop) > 0 && (CurrentProgress.Status & ProcessStatus.QueueItemForceCancel) > 0)
            {
                // The cancel test requires both the force-to-stop and force-cancel flags on the
                // status; only then is the run reported as a user cancel.
                throw new OperationCanceledException("The download operation was cancelled by user");
            }

            // A chapter error left by the loop becomes the item's error status and message, and is
            // rethrown as the inner exception of a new one.
            if (_currentException != null)
            {
                (CurrentProgress).Status = ProcessStatus.QuequeItemError;
                (CurrentProgress).Message = ConvertExceptionToMessage(_currentException, targetFolder);
                throw new Exception("Download chapter file exception.", _currentException);
            }

            // Resources are fetched only after all chapters succeed, and a null or empty list
            // skips this phase.
            if (masterVideoAsset.Resources != null)
            {
                if (masterVideoAsset.Resources.Count > 0)
                {
                    // This counter and the resource count drive the "Downloading resource
                    // (n/total)" text in the started handler.
                    var resourceSequenceIndex = 1;
                    var totalResourceCount = masterVideoAsset.Resources.Count;
                    foreach (var resource in masterVideoAsset.Resources)
                    {
                        try
                        {
                            var downloadLink = resource.FileUrl;

                            // A resource without a URL is logged and skipped without advancing the
                            // counter. For example, with resources A (no link) and B, B is
                            // reported as 1/2.
                            if (string.IsNullOrWhiteSpace(downloadLink))
                            {
                                writer.Write(null, string.Format("No download link is available (Resource File Name: {0}).", resource.FileName), "{599BB2A7-F607-44A5-BBC9-63919F900E28}");
                                continue;
                            }

                            // The temp file is named by resource Id; the finished handler renames
                            // it to Id plus `resource.Ext`, which is the name the install step
                            // looks for.
                            var tempDownloadFilePath = LongPath.Combine(targetFolder, string.Format("{0}{1}", resource.Id, TEMP_DOWNLOAD_EXTENSION));
                            _currentException = null;
                            if (_currentDownloader != null)
                            {
                                _currentDownloader = null;
                            }

                            // Resources are not chapters, so the finished handler leaves them
                            // unencrypted.
                            _currentDownloader = new VideoDownloader(downloadLink, tempDownloadFilePath)
                            {
                                Proxy = _currentProxy,
                                ConnectionTimeout = 60,
                                FileExtension = resource.Ext,
                                DownloadFileType = FileType.Resource,
                                TotalTasks = totalResourceCount,
                                CurrentTaskSequenceId = resourceSequenceIndex
                            };
                            _currentDownloader.ProgressChanged += VideoDownloader_DownloadProgressChanged;
                            _currentDownloader.DownloadStarted += VideoDownloader_DownloadStarted;
                            _currentDownloader.DownloadFinished += VideoDownloader_DownloadFinished;
                            _currentDownloader.DownloadExceptionThrown += VideoDownloader_DownloadExceptionThrown;
                            _currentDownloader.DownloadCancelled += VideoDownloader_DownloadCancelled;
                            _currentDownloader.Execute();
                            _currentDownloader = null;

                            //If download operation is cancelled
                            if ((CurrentProgress.Status & ProcessStatus.QueueItemForceToStop) > 0 && (CurrentProgress.Status & ProcessStatus.QueueItemForceCancel) > 0)
                            {
                                break;
                            }
                            if (_currentException != null)
                            {
                                break;
                            }
                            // Advanced only after a resource downloads without cancel or error.
                            resourceSequenceIndex++;
                        }
                        catch (Exception ex)
                        {
                            CurrentProgress.Status = ProcessStatus.QuequeItemError;
                            CurrentProgress.Message = string.Format("Download resource failed. {0}", ex.Message);
                            // Direct exceptions during a resource download mark the item as failed
                            // and rethrow.
                            throw;
                        }
                    }

                    //If download operation is cancelled
                    if ((CurrentProgress.Status & ProcessStatus.QueueItemForceToStop) > 0 && (CurrentProgress.Status & ProcessStatus.QueueItemForceCancel) > 0)
                    {
                        // The same dual-flag cancel test as for chapters, applied once the
                        // resource loop ends.
                        throw new OperationCanceledException("The download operation was cancelled by user");
                    }

                    // A resource error from the event handler fails the whole download, unlike
                    // subtitle errors.
                    if (_currentException != null)
                    {
                        (CurrentProgress).Status = ProcessStatus.QuequeItemError;
                        (CurrentProgress).Message = ConvertExceptionToMessage(_currentException, targetFolder);
                        throw new Exception("Download resource file exception.", _currentException);
                    }
                }
            }

            (CurrentProgress).Status = ProcessStatus.QuequeItemDownloaded;
            (CurrentProgress).Message = "Download completed.";
            (CurrentProgress).Progress = 1;
        }
        #endregion /Download Exchange Content Functions

        #region Install Exchange Content MetaData Functions

        /// <summary>
        /// Builds the package metadata from the asset details and the files in `targetFolder`,
        /// saves it to the share under `_xmlBaseUrlName`, then acknowledges the download. Progress
        /// steps are 0, 0.3, 0.6 and 1.
        /// </summary>
        private void InstallExchangeContentMetaData(string targetFolder)
        {
            // Defaults used when there is no cover image or it can't be resolved; a null checksum
            // leaves the package without a cover.
            string coverImageChecksum = null;
            long coverImageSize = 0;
            var coverImageExtension = ".jpg";
            try
            {
                (CurrentProgress).Progress = 0;
                (CurrentProgress).Status = ProcessStatus.QueueItemInstalling;
                (CurrentProgress).Message = "Installing content...";

                #region Move Cover Image
                // Cover handling is best effort: any failure is logged and installation carries
                // on.
                if (RecordDetail.CoverImageUri != null)
                {
                    try
                    {
                        var resourceManager = this.GetService<IResourceManager>();
                        var coverImagePath = resourceManager.GetResourceLocalPath(RecordDetail.CoverImageUri);
                        // An empty local path means the image isn't cached yet; it is downloaded
                        // through the resource manager and its path is looked up again.
                        if (string.IsNullOrWhiteSpace(coverImagePath))
                        {
                            //need to download first
                            resourceManager.DownloadResourceStream(RecordDetail.CoverImageUri);
                            coverImagePath = resourceManager.GetResourceLocalPath(RecordDetail.CoverImageUri);
                        }

                        if (!string.IsNullOrWhiteSpace(coverImagePath))
                        {
                            var coverImageFileInfo = new FileInfo(coverImagePath);
                            coverImageSize = coverImageFileInfo.Length;
                            using (var coverChecksumCal = new CVPackage::ElvaRiaPackageUtil.CvCalculator())
                            {
                                // The uppercase MD5 of the image becomes both its stored file name
                                // and its checksum in the package.
                                coverImageChecksum = coverChecksumCal.MD5CalcFile(coverImagePath).ToUpper();
                            }

                            // The extension is taken from the cached file, replacing the `.jpg`
                            // default.
                            coverImageExtension = Path.GetExtension(coverImagePath);
                            var coverImageMovePath = LongPath.Combine(targetFolder, string.Format("{0}{1}", coverImageChecksum, coverImageExtension));
                            // The cached image is copied, not moved, into the working folder as
                            // `<checksum><extension>`.
                            File.Copy(coverImagePath, coverImageMovePath);
                        }
                    }
                    catch (Exception ex)
                    {
                        // Logs the failure with the asset Id and doesn't rethrow, so the rest of
                        // the install still runs.
                        this.GetService<IWriter>().Write(ex, string.Format("Failed to import cover image into working folder (Asset ID: {0}).", RecordDetail.RemoteId), "{36EC1D4E-01DB-436E-85DE-ADB348B16435}");
                    }
                }
                #endregion /Move Cover Image

                (CurrentProgress).Progress = 0.3;

                //Get asset and chapters list by tracking code
                var masterVideo = this.GetService<ITransactionManager>().GetAssetDetailsByTrackingCode<MasterVideoAsset>(RecordDetail.TrackingCode);
                // Details are fetched again by tracking code; with no asset or no chapter list the
                // install fails with a message asking for a service restart.
                if (masterVideo == null || masterVideo.Chapters == null)
                {
                    throw new Exception(string.Format("No chapter metadata is available.{0}{0}Please restart ElvaRia Publisher service and then try again.", Environment.NewLine));
                }

                // The broadcast date is converted to local time and also serves as the fallback
                // for the year.
                var localBroadCast = (masterVideo.DateBroadcast == null) ? (DateTime?)null : (masterVideo.DateBroadcast.Value).ToLocalTime();
                // Asset duration arrives in milliseconds and is formatted as H:MM:SS; for example,
                // 5,025,000 ms gives "1:23:45".
                var duration = TimeSpan.FromMilliseconds((double)masterVideo.Duration);
                // Year comes from the production year when present, otherwise from the local
                // broadcast year, otherwise null. The audience value is 0 when the asset has no
                // audience list.
                var masterClkPackage = new CVPackage::ElvaRiaPackageUtil.ClkPackage
                {
                    Title = masterVideo.Name,
                    SeriesID = 0,
                    Series = (masterVideo.Series == null)
                                ? null
                                : new CVPackage::ElvaRiaPackageUtil.CvSeries
                                {
                                    // A series is attached by name only; its Id is fixed at 0 on
                                    // the package.
                                    Name = masterVideo.Series.Name
                                },

                    CoverImage = string.IsNullOrWhiteSpace(coverImageChecksum) ? null : new CVPackage::ElvaRiaPackageUtil.ClkPackage.AttachedFile
                    {
                        Checksum = coverImageChecksum,
                        Size = coverImageSize,
                        Extension = coverImageExtension
                    },
                    Description = masterVideo.Description,
                    Duration = string.Format("{0:0}:{1:00}:{2:00}", duration.Hours, duration.Minutes, duration.Seconds),
                    IntendedAudienceValue = (masterVideo.Audiences == null) ? 0 : MapMasterAudiencesToPublisherAudienceValue(masterVideo.Audiences.Data, masterVideo.CountryCode),
                    AudienceRatingID = MapMasterRatingToPublisherRating(masterVideo.Rating, masterVideo.CountryCode),

                    Country = masterVideo.CountryCode,
                    Distributor = masterVideo.Distributor?.Name,
                    Producer = masterVideo.Producer?.Name,
                    Year = masterVideo.ProductionYear == null ? (localBroadCast != null ? localBroadCast.Value.Year.ToString() : null) : masterVideo.ProductionYear.ToString(),
                    Source = masterVideo.Channel?.Name,
                    DateBroadcast = localBroadCast
                };

                // Only non-blank tag names are added, trimmed of surrounding spaces.
                if (masterVideo.Tags?.Data != null && masterVideo.Tags.Data.Count > 0)
                {
                    foreach (var tag in masterVideo.Tags.Data)
                    {
                        if (!string.IsNullOrWhiteSpace(tag.Name))
                        {
                            var masterTag = new CVPackage::ElvaRiaPackageUtil.CvTag
                            {
                                Name = tag.Name.Trim()
                            };
                            masterClkPackage.Tags.Add(masterTag);
                        }
                    }
                }

                // Chapters are numbered from 0 in list order, the same order the download loop
                // used.
                if (masterVideo.Chapters.Count > 0)
                {
                    var chapterNumber = 0;
                    foreach (var chapter in masterVideo.Chapters)
                    {
                        // Every chapter is recorded with a `.mp4` extension and its checksum,
                        // which matches the checksum-based file name used by the download step.
                        var chapterObj = new CVPackage::ElvaRiaPackageUtil.ClkPackage.Chapter
                        {
                            Title = string.IsNullOrWhiteSpace(chapter.Title) ? string.Empty : chapter.Title,
                            Time = (int)chapter.Duration,
                            Checksum = chapter.Checksum,
                            Extension = ".mp4",
                            Number = chapterNumber++
                        };
                        masterClkPackage.Chapters.Add(chapterObj);
                    }
                }

                // Each resource whose downloaded file `<Id><Ext>` exists is renamed by its MD5
                // checksum and added to the package; resources whose file is missing are silently
                // left out.
                if (masterVideo.Resources != null && masterVideo.Resources.Count > 0)
                {
                    foreach (var resource in masterVideo.Resources)
                    {
                        // This name matches what the finished handler produced from the
                        // `<Id>.cvex` temp file and the resource extension.
                        var rawFileName = LongPath.Combine(targetFolder, string.Format("{0}{1}", resource.Id, resource.Ext));
                        if (File.Exists(rawFileName))
                        {
                            string coverChecksum;
                            using (var resChecksumCal = new CVPackage::ElvaRiaPackageUtil.CvCalculator())
                            {
                                coverChecksum = resChecksumCal.MD5CalcFile(rawFileName).ToUpper();
                            }

                            var newFileName = LongPath.Combine(targetFolder, string.Format("{0}{1}", coverChecksum, resource.Ext));
                            // `File.Move` throws if a file with this checksum name already exists,
                            // and the catch below then fails the install.
                            File.Move(rawFileName, newFileName);

                            var resObj = new CVPackage::ElvaRiaPackageUtil.ClkPackage.Resource
                            {
                                Title = resource.Title,
                                Checksum = coverChecksum,
                                Extension = resource.Ext,
                                Number = resource.Order,
                                Path = newFileName
                            };
                            masterClkPackage.Resources.Add(resObj);
                        }
                    }
                }

                //Install new package
                (CurrentProgress).Progress = 0.6;

                // Hands the finished package to the exchange content manager, which stores it
                // under the unique base name chosen earlier.
                this.GetService<ElvaRia.Exchange.Components.IExchangeContentManager>().SaveAssetMetadataToShare(masterClkPackage, _xmlBaseUrlName, RecordDetail.Message);

                //Update download status to server
                var recordManager = this.GetService<IRecordManager>();
                // The server is only told about the download when a record manager service is
                // available.
                if (recordManager != null)
                {
                    recordManager.AcknowledgeDownloadStatus(RecordDetail);
                }

                (CurrentProgress).Progress = 1;
                (CurrentProgress).Status = ProcessStatus.QueueItemInstalled;
                (CurrentProgress).Message = "Content installed.";
            }
            catch (Exception ex)
            {
                // A cancel is recognised only by an exact, case-insensitive match of the exception
                // message. It gets a cancel status, every other error gets an error status with
                // its message, and both are rethrown.
                if (string.Compare(ex.Message, "The CLK installation operation was cancelled by user", true) == 0)
                {
                    (CurrentProgress).Status = ProcessStatus.QueueItemCancel;
                    (CurrentProgress).Message = "Installation operation was cancelled.";
                }
                else
                {
                    (CurrentProgress).Status = ProcessStatus.QueueItemWithError;
                    (CurrentProgress).Message = ex.Message;
                }
                // Rethrowing lets the caller see the failure after the status has been recorded.
                throw;
            }
        }

        #endregion /Install Exchange Content MetaData Functions

        #region Video Downloader Event Item Listeners

        /// <summary>
        /// Converts the downloader's 0–100 percent to the 0–1 scale; for example, 45 becomes 0.45.
        /// The value covers the current file only, since the started handler resets it to 0.
        /// </summary>
        private void VideoDownloader_DownloadProgressChanged(object sender, DownloadProgressChangedEventArgs e)
        {
            (CurrentProgress).Progress = ((double)e.ProgressPercentage) / 100;
        }

        /// <summary>
        /// Resets progress for each new file and words the message by file type, using the sequence
        /// number and total set when the downloader was created.
        /// </summary>
        private void VideoDownloader_DownloadStarted(object sender, EventArgs e)
        {
            try
            {
                (CurrentProgress).Progress = 0;
                (CurrentProgress).Status = ProcessStatus.QuequeItemDownloading;

                // The sender is always the downloader the loops built, so the cast gives access to
                // its type and counters.
                var currentDownloader = (VideoDownloader)sender;
                switch (currentDownloader.DownloadFileType)
                {
                    case FileType.Chapter:
                        (CurrentProgress).Message = string.Format("Downloading chapter ({0}/{1})", currentDownloader.CurrentTaskSequenceId, currentDownloader.TotalTasks);
                        break;
                    case FileType.Subtitle:
                        (CurrentProgress).Message = string.Format("Downloading subtitle ({0}/{1})", currentDownloader.CurrentTaskSequenceId, currentDownloader.TotalTasks);
                        break;
                    case FileType.Resource:
                        (CurrentProgress).Message = string.Format("Downloading resource ({0}/{1})", currentDownloader.CurrentTaskSequenceId, currentDownloader.TotalTasks);
                        break;
                    default:
                        (CurrentProgress).Message = string.Format("Downloading ({0}/{1})", currentDownloader.CurrentTaskSequenceId, currentDownloader.TotalTasks);
                        break;
                }
            }
            catch (Exception ex)
            {
                // Errors while updating status are only logged, so the download itself continues.
                this.GetService<IWriter>().Write(ex, null, "{951CD853-E773-44E5-9AFC-6A747ED06B04}");
            }
        }

        /// <summary>
        /// Runs when a file completes. It renames the temp file to its real extension and encrypts
        /// chapter videos in place; any failure goes into `_currentException` so the loops treat it
        /// as a download error.
        /// </summary>
        private void VideoDownloader_DownloadFinished(object sender, EventArgs e)
        {
            try
            {
                var currentDownloader = (VideoDownloader)sender;

                // For example, `ABC123.cvex` with extension `.mp4` becomes `ABC123.mp4`.
                var tempDownloadFilePath = currentDownloader.SavePath;
                var targetFilePath = Path.ChangeExtension(tempDownloadFilePath, currentDownloader.FileExtension);
                // An existing target is deleted first because `File.Move` fails when the
                // destination already exists.
                if (File.Exists(targetFilePath))
                {
                    File.Delete(targetFilePath);
                }
                File.Move(tempDownloadFilePath, targetFilePath);

                // Only chapter videos are encrypted; subtitles and resources stay as downloaded.
                if (currentDownloader.DownloadFileType == FileType.Chapter)
                {
                    if (!File.Exists(targetFilePath))
                    {
                        _currentException = new Exception("The downloaded video cannot be found.");
                        return;
                    }

                    // `CvCrypto` is disposed right after encrypting the one file.
                    using (var crypto = new CVPackage::ElvaRiaPackageUtil.CvCrypto())
                    {
                        crypto.EncryptFile(targetFilePath);
                    }
                }
            }
            catch (Exception exception)
            {
                // Failures in rename or encryption are logged and stored in _currentException,
                // so the download loop handles them like a download error.
                this.GetService<IWriter>().Write(exception, null, "{6DE3CC28-5510-43D1-842F-3A88CBFB4C1B}");
                _currentException = exception;
            }
        }

        /// <summary>
        /// Records the downloader's error for the loops to inspect and drops the reference to the
        /// failed downloader.
        /// </summary>
        private void VideoDownloader_DownloadExceptionThrown(object sender, AsyncCompletedEventArgs e)
        {
            _currentException = e.Error;
            _currentDownloader = null;
        }

        /// <summary>
        /// Removes the partial temp file when a download is cancelled, and sets the cancelled
        /// status in `finally` so the status is updated even if the delete fails.
        /// </summary>
        private void VideoDownloader_DownloadCancelled(object sender, EventArgs e)
        {
            try
            {
                var currentDownloader = (VideoDownloader)sender;

                if (File.Exists(currentDownloader.SavePath))
                {
                    File.Delete(currentDownloader.SavePath);
                }
            }
            catch (Exception exception)
            {
                // A failed delete is only logged, which can leave a `.cvex` file behind in the
                // working folder.
                this.GetService<IWriter>().Write(exception, null, "{84E118D2-6AB4-4647-AC27-A2F1C88C1D2E}");
            }
            finally
            {
                (CurrentProgress).Status = ProcessStatus.QuequeItemCancelled;
                (CurrentProgress).Message = string.Format("Download operation was cancelled.");
            }
        }

        #endregion /Video Downloader Event Item Listeners
    }
}
