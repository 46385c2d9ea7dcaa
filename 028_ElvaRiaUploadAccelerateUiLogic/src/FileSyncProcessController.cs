/*
 * Drives the sync pass for every repository file returned by the file searcher. For each file it
 * obtains a source file from the local cache, from the file FileUtil.GetFile returns for an H.264
 * MP4 whose frame height matches the target location, or by conversion. It then uploads that file
 * when video upload is enabled, and archives it into the local cache when the synced location is
 * the one to cache. BeginProcessTask starts the pass, and EndProcessTask raises a flag the loop
 * polls between steps, which cancels by throwing OperationCanceledException. Temporary paths and
 * the shared progress objects are handled after each file in a finally block.
 */
namespace ElvaRia.Upload.Accelerate.UiLogic
{
    using System;
    using System.Collections.Generic;
    using System.Diagnostics.CodeAnalysis;
    using System.Drawing;
    using System.IO;

    using ElvaRia.Upload.Accelerate.DataContracts;
    using ElvaRia.Upload.Accelerate.Extensions;
    using ElvaRia.Upload.Components;
    using ElvaRia.Upload.Components.Controller;
    using ElvaRia.Upload.Components.Controller.Database;

    public class FileSyncProcessController : ProcessControllerInThreadPool
    {
        private bool disposed;

        /// <summary>
        /// Set by EndProcessTask and cleared by BeginProcessTask. SyncAllFiles checks it before and
        /// after each long step, so a conversion or upload in progress runs to its end before a
        /// stop takes effect.
        /// </summary>
        private bool stopping = false;
      
      
        public FileSyncProcessController(IServiceProvider parentProvider) : base(parentProvider)
        {
            this.stopping = false;
        }

        protected override void BeginProcessTask()
        {
            // Cleared so that a stop left over from a previous run does not cancel this one
            // immediately.
            this.stopping = false;
            this.SyncAllFiles();
        }      

        protected override void EndProcessTask()
        {
            // Only raises the flag; the loop reacts at its next check by throwing out of the pass.
            this.stopping = true;
        }

        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                this.disposed = true;
            }

            base.Dispose(disposing);
        }

        private void SyncAllFiles()
        {
            IEnumerable<RepositoryFileInfo> repositoryFiles = this.GetRepositoryFiles();

            foreach (RepositoryFileInfo repositoryFile in repositoryFiles)
            {
                // Per-file state: isExistLocalCache selects the cache path, and shouldConvert
                // starts true and is cleared when a usable file already exists. Both paths are
                // handed to the finally block for deletion.
                bool isExistLocalCache = false;
                bool shouldConvert = true;
                string sourceFilePath = null, albumFileName = null;
                ILogWriter logger = null;
                try
                {
                    logger = this.GetService<ILogWriter>();

                    if (this.stopping)
                    {
                        throw new OperationCanceledException();
                    }

                    //check if existed in cached repositories
                    isExistLocalCache = this.IsFileExistedInLocalCache(repositoryFile);

                    // When the file is not cached, only an H.264 MP4 can skip conversion, and only
                    // when the file from FileUtil.GetFile has a frame height that maps to the
                    // file's own Location. For example, a 720-high file with Location MP4_720 is
                    // used as is, while the same file with Location MP4_480 is still converted.
                    if (!isExistLocalCache)
                    {
                        if (VideoUtility.IsH264MP4Video(repositoryFile.FilePath))
                        {
                            //分离出相册文件
                            albumFileName = FileUtil.GetFile(repositoryFile, this);

                            DataLocations location = this.GetVideoFileDataLocation(albumFileName);
                            if (location == repositoryFile.Location)
                            {
                                shouldConvert = false;
                                sourceFilePath = albumFileName;
                            }
                        }
                    }
                    else
                    {
                        // When the file is cached, the cached data is copied to a temporary file
                        // that becomes the source. It is converted again only when Location is
                        // None.
                        sourceFilePath = this.RetrieveConvertedFile(repositoryFile);
                        if (this.stopping)
                        {
                            throw new OperationCanceledException();
                        }

                        //不转换
                        if (repositoryFile.Location != DataLocations.None)
                        {
                            shouldConvert = false;
                        }
                    }

                    // The converter's destination path becomes the source used for upload and
                    // archiving.
                    if (shouldConvert)
                    {
                        //convert 
                        FileConversionPara conversionPara = this.ConvertFile(repositoryFile);
                        sourceFilePath = conversionPara.DestinationFilePath;
                        if (conversionPara != null && conversionPara.ProgressInfo != null)
                        {
                            // An Error or Aborted conversion is logged with the progress
                            // exception, and the file is skipped. The continue still runs the
                            // finally block, so the temporary paths are deleted and progress is
                            // reset.
                            if (conversionPara.ProgressInfo.ConversionState == FileConversionStates.Error
                                || conversionPara.ProgressInfo.ConversionState == FileConversionStates.Aborted)
                            {
                                logger.WriteLine("Conversion was aborted due to error or cancelled by user (File: {0}; Resolution: {1}). Reason: {2}",
                                                 repositoryFile.FileUri.ToString(),
                                                 repositoryFile.Location,
                                                 conversionPara.ProgressInfo.Exception.ToString());
                                continue;
                            }
                        }

                        if (this.stopping)
                        {
                            throw new OperationCanceledException();
                        }
                    }

                    // Copies the codec manager's hardware-acceleration flag into the shared
                    // CodecInfo before uploading.
                    this.TryToAnalyzeCodecInfo();

                    if (this.stopping)
                    {
                        throw new OperationCanceledException();
                    }

                    //upload
                    if (this.IsVideoUploadEnabled())
                    {
                        // An upload that does not reach the Uploaded state is only logged; the
                        // caching step below still runs.
                        FileUploadPara uploadPara = this.UploadFile(repositoryFile, sourceFilePath);
                        if (!this.IsFileUploaded(uploadPara))
                        {
                            logger.WriteLine(
                                "Unable to upload the chapter file (ID: {0}; Resolution: {1}).",
                                repositoryFile.Id,
                                repositoryFile.Location);
                        }

                        if (this.stopping)
                        {
                            throw new OperationCanceledException();
                        }
                    }

                    //doCache
                    if (repositoryFile.LocalCacheLocation != DataLocations.None && !isExistLocalCache)
                    {
                        // Caching happens only when a cache location is set, the file did not come
                        // from the cache, and the cache location equals the location being synced.
                        // For example, syncing MP4_480 while LocalCacheLocation is MP4_1080 only
                        // writes a log line.
                        if (repositoryFile.LocalCacheLocation == repositoryFile.Location)
                        {
                            // A null or empty source path cannot be opened, so it is logged
                            // instead of archived.
                            if (!string.IsNullOrEmpty(sourceFilePath))
                            {
                                this.ArchiveFile(repositoryFile, sourceFilePath);
                            }
                            else
                            {
                                logger.WriteLine("Unable to cache the chapter due to invalid file path (ID: {0}; Resolution: {1}).",
                                    repositoryFile.Id,
                                    repositoryFile.Location);
                            }
                        }
                        else
                        {
                            logger.WriteLine("No caching is required as its current resolution is not the highest one (Chapter ID: {0}; Syncing Resolution: {1}; Caching Resolution: {2}).",
                                repositoryFile.Id,
                                repositoryFile.Location,
                                repositoryFile.LocalCacheLocation);
                        }                        
                    }
                }
                catch (OperationCanceledException ex)
                {
                    // Cancellation leaves the whole pass and skips the completion message; the
                    // finally block still runs for this file first.
                    throw ex;
                }
                catch (Exception ex)
                {
                    // Other failures are logged with the file's URI, and the loop continues with
                    // the next file.
                    logger.WriteError(ex, string.Format("unable to process file. {0}", repositoryFile.FileUri.ToString()), "{2842AAFC-D3BA-412B-A586-7816D2E7850C}");
                }
                finally
                {
                    //delete the temp file
                    FileUtil.DeleteFileSilently(albumFileName);
                    // The source path is passed to DeleteFileSilently too, whether it came from
                    // the cache copy, the converter or FileUtil.GetFile.
                    FileUtil.DeleteFileSilently(sourceFilePath);

                    // Resets conversion and upload progress so the next file starts idle at zero
                    // percent.
                    this.ResetAllProgress();
                }
            }

            var fileSearchProgress = this.GetService<FileSearchProgress>();
            // Reached only when the loop finishes without cancellation.
            fileSearchProgress.Activity = "All sync process completed.";
        }

        #region private helper method

        /// <summary>
        /// 获取待同步的仓库文件列表。
        /// </summary>
        private IEnumerable<RepositoryFileInfo> GetRepositoryFiles()
        {
            FileSearchProgress fileSearchProgress = this.GetService<FileSearchProgress>();
            IFileSearcher fileSearcher = this.GetService<IFileSearcher>();
            FileSearchPara pathFindingPara = new FileSearchPara
                                                 {
                                                     ProgressInfo = fileSearchProgress
                                                 };

            IEnumerable<RepositoryFileInfo> repositoryFiles =
                fileSearcher.GetFiles(pathFindingPara);
            return repositoryFiles;
        }

        /// <summary>
        /// 复制本地缓存的转换文件
        /// </summary>
        private string RetrieveConvertedFile(RepositoryFileInfo repositoryFile)
        {
            // The checksum and location together select one cached entry.
            Guid checksum = repositoryFile.Checksum;
            DataLocations location = repositoryFile.Location;
            checksum.ToUpper();

            var cacheDataManager = this.GetService<ICacheDataManager>();
            // Returns null when no cache manager is registered, or when the manager has no data
            // for this checksum and location.
            if (cacheDataManager == null)
            {
                return null;
            }
            using (Stream stream = cacheDataManager.GetCacheData(checksum, location))
            {
                if (stream == null)
                {
                    return null;
                }

                var tempFileController = this.GetService<ElvaRiaPackageUtil.CvTempFileController>();
                // The temporary file gets the converted-file extension for this location.
                // SyncAllFiles passes the returned path to DeleteFileSilently in its finally
                // block.
                string extendFileName = ElvaRia.Upload.Components.Data.FilePathFinder.GetConvertedFileExtension(location);
                var filePath = tempFileController.GetTempFile(extendFileName, true);

                stream.SaveToFile(filePath);
                return filePath;
            }
        }

        /// <summary>
        /// decryptedSourceFilePath is optional and is passed through as SourceFilePath;
        /// SyncAllFiles calls this without it. The returned parameter object is read afterwards for
        /// DestinationFilePath and for the conversion state.
        /// </summary>
        private FileConversionPara ConvertFile(RepositoryFileInfo repositoryFile, string decryptedSourceFilePath = null)
        {
            FileConversionProgress conversionProgress = this.GetService<FileConversionProgress>();
            IFileConverter converter = this.GetService<IFileConverter>();
            FileConversionPara conversionPara = new FileConversionPara()
            {
                FileInfo = repositoryFile,
                ProgressInfo = conversionProgress,
                SourceFilePath = decryptedSourceFilePath
            };

            converter.ConvertFile(conversionPara);

            return conversionPara;
        }

        private bool IsFileValid(string filePath)
        {
            if (string.IsNullOrEmpty(filePath))
            {
                return false;
            }

            FileInfo fileInfo = new FileInfo(filePath);
            if (!fileInfo.Exists || fileInfo.Length <= 0)
            {
                return false;
            }

            return true;
        }

        private bool IsFileUploaded(FileUploadPara uploadPara)
        {
            // Tests the Uploaded bit, so any state combining Uploaded with other flags counts as
            // uploaded; a null parameter or null progress gives false.
            if (uploadPara != null && uploadPara.ProgressInfo != null
                && ((uploadPara.ProgressInfo.UploadState & FileUploadStates.Uploaded) > 0))
            {
                return true;
            }

            return false;
        }

        private void TryToAnalyzeCodecInfo()
        {
            CodecInfo codecInfo = this.GetService<CodecInfo>();
            ICodecInfoManager codecInfoManager = this.GetService<ICodecInfoManager>();
            codecInfo.HardwareAccelerationInUse = codecInfoManager.HardwareAccelerationEnabled;                       
        }

        /// <summary>
        /// Save and report errors are logged, not rethrown, so a failed archive never fails the
        /// file. The Archived report is saved only after ArchiveFileToHost returns.
        /// </summary>
        private void ArchiveFile(RepositoryFileInfo repositoryFile, string filePath)
        {
            int id = repositoryFile.Id;
            Guid checksum = repositoryFile.Checksum;
            DataLocations location = repositoryFile.Location;

            try
            {
                this.ArchiveFileToHost(filePath, id, checksum, location);
                this.SendArchivedSuccessReport(id, location);
            }
            catch (Exception ex)
            {
                var logger = this.GetService<ILogWriter>();
                logger.WriteError(ex, "Error occurred while archiving file.", "{6F0F8C13-636D-43F1-B7F8-AA2A9C6FAD0C}");
            }
        }

        private void ArchiveFileToHost(string filePath, int chapterId, Guid checksum, DataLocations location)
        {
            ICacheDataManager cacheDataManager = this.GetService<ICacheDataManager>();
            // Without a registered cache manager nothing is saved, yet ArchiveFile still goes on
            // to send the Archived report.
            if (cacheDataManager == null)
            {
                return;
            }

            FileInfo fileInfo = new FileInfo(filePath);
            long fileSize = fileInfo.Length;

            // FileShare.ReadWrite lets other handles keep the file open while it is streamed into
            // the cache. The size is read beforehand and passed with the stream.
            using (FileStream fileStream = new FileStream(
                filePath, FileMode.Open, FileAccess.Read,
                 FileShare.ReadWrite))
            {
                cacheDataManager.SaveCacheData(fileStream, fileSize, checksum, location);
            }
        }

        /// <summary>
        /// 向工具栏上传成功报告。
        /// </summary>
        /// <param name="chapterId">Chapter ID</param>
        /// <param name="location">The archived material's resolution.</param>
        private void SendArchivedSuccessReport(int chapterId, DataLocations location)
        {
            // The report is made of the chapter ID, the resolution derived from the location and
            // the Archived type; no message is set.
            FileResolutions resolution = location.ConvertToResolution();

            SyncReport report = new SyncReport
            {
                ChapterId = chapterId,
                Message = null,
                ReportType = SyncReportTypes.Archived,
                Resolution = resolution
            };

            ISyncReportManager reportManager = this.GetService<ISyncReportManager>();
            reportManager.SaveReport(report);
        }

        /// <summary>
        /// Only the checksum is passed to CleanCacheData, not the location. A missing cache manager
        /// makes this return quietly, and errors are logged, not rethrown.
        /// </summary>
        private void CleanArchiveFile(RepositoryFileInfo repositoryFile)
        {
            Guid checksum = repositoryFile.Checksum;

            ICacheDataManager cacheDataManager = this.GetService<ICacheDataManager>();
            if (cacheDataManager == null)
            {
                return;
            }

            try
            {
                cacheDataManager.CleanCacheData(checksum);
            }
            catch (Exception ex)
            {
                var logger = this.GetService<ILogWriter>();
                logger.WriteError(ex, "Error occurred while cleaning archive files.", "{4207D6E3-85D4-41F6-A8B7-AEBA3B29AD58}");
            }
        }

        private bool IsVideoUploadEnabled()
        {
            try
            {
                ISimpleSettingManager settingMgr = this.GetService<ISimpleSettingManager>();
                SimpleSetting simpleSetting = this.GetService<SimpleSetting>();

                // Refreshes the shared SimpleSetting from the setting manager on every call, then
                // returns the stored value.
                simpleSetting.IsVideoUploadEnabled = settingMgr.IsVideoUploadEnabled();

                return simpleSetting.IsVideoUploadEnabled.Value;
            }
            catch (Exception ex)
            {
                var logger = this.GetService<ILogWriter>();
                logger.WriteError(ex, "unable to get video upload enabled setting.", "{A0386C0E-48FD-436F-B15C-4FF5EC61B242}");

                // If the setting cannot be read, upload defaults to enabled.
                return true;
            }
        }

        private FileUploadPara UploadFile(RepositoryFileInfo repositoryFile, string sourceFilePath)
        {
            FileUploadProgress uploadProgress = this.GetService<FileUploadProgress>();
            IFileUploader uploader = this.GetService<IFileUploader>();
            // Builds a new file record that keeps the original ID, checksum and locations but
            // points at the chosen source file as a CacheFiles item. Its StreamCreator opens a new
            // read stream on that path each time it is called.
            RepositoryFileInfo uploadFile = new RepositoryFileInfo { Checksum = repositoryFile.Checksum, FilePath = sourceFilePath, Location = repositoryFile.Location,  LocalCacheLocation = repositoryFile.LocalCacheLocation, RepositoryType = RepositoryTypes.CacheFiles, StreamCreator = () => new FileStream(sourceFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite), Id = repositoryFile.Id};
            FileUploadPara uploadPara = new FileUploadPara
            {
                FileInfo = uploadFile,
                ProgressInfo = uploadProgress
            };

            uploader.UploadFile(uploadPara);

            return uploadPara;
        }    

        private void ResetAllProgress()
        {
            // Conversion Progress.
            FileConversionProgress conversionProgress = this.GetService<FileConversionProgress>();
            // Runs after every file so that a failed or aborted file's exception and state do not
            // carry over to the next.
            conversionProgress.Exception = null;
            conversionProgress.Percentage = 0;
            conversionProgress.ConversionState = FileConversionStates.Idle;

            // Upload Progress.
            FileUploadProgress uploadProgress = this.GetService<FileUploadProgress>();
            uploadProgress.Exception = null;
            uploadProgress.Percentage = 0;
            uploadProgress.UploadState = FileUploadStates.Idle;
        }

        private bool IsFileExistedInLocalCache(RepositoryFileInfo repositoryFile)
        {
            bool isExisted = false;

            var cacheDataManager = this.GetService<ICacheDataManager>();
            if (cacheDataManager != null)
            {
                // With no cache manager registered, the file is treated as not cached and takes
                // the conversion path.
                isExisted = cacheDataManager.IsCacheExisted(repositoryFile.Checksum, repositoryFile.Location);
            }

            return isExisted;
        }

        private DataLocations GetVideoFileDataLocation(string videoFilePath)
        {
            DataLocations dataLocation = DataLocations.None;

            try
            {
                // Returns None for an empty path or a missing file, and for any exception while
                // reading the frame size, which is logged.
                if (!string.IsNullOrEmpty(videoFilePath) && File.Exists(videoFilePath))
                {
                    Size size = VideoUtility.GetVideoFrameSize(videoFilePath);
                    // Only exact heights map; for example 1088 or 544 give None. Both 576 and 720
                    // map to MP4_720.
                    switch (size.Height)
                    {
                        case 240:
                            dataLocation = DataLocations.MP4_240;
                            break;

                        case 360:
                            dataLocation = DataLocations.MP4_360;
                            break;

                        case 480:
                            dataLocation = DataLocations.MP4_480;
                            break;

                        case 576:
                            dataLocation = DataLocations.MP4_720;
                            break;

                        case 720:
                            dataLocation = DataLocations.MP4_720;
                            break;
                        case 1080:
                            dataLocation = DataLocations.MP4_1080;
                            break;

                        default:
                            dataLocation = DataLocations.None;
                            break;
                    }
                }
            }
            catch (Exception ex)
            {
                var logger = this.GetService<ILogWriter>();
                logger.WriteError(ex, string.Format("Fail to determine the video resolution of file - {0}.", videoFilePath), "{E36A362C-5A35-4185-9ED9-5835C768B158}");
            }

            return dataLocation;
        }
     
        #endregion

    }
}
