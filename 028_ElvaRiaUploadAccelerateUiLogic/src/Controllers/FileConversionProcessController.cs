/*
 * Runs a batch pass that converts each file returned by the file searcher and checks that the
 * converter left a non-empty output file. It then saves that output into the cache data manager
 * and records an Archived sync report. BeginProcessTask runs the whole pass. EndProcessTask only
 * raises a flag that the loop polls between steps, and a raised flag ends the pass by throwing
 * OperationCanceledException. Collaborators, including the shared progress objects, come from
 * GetService on each use. Conversion and upload progress are reset after every file, whether it
 * succeeded, was skipped or failed.
 */
namespace ElvaRia.Upload.Accelerate.UiLogic.Controllers
{
    using System;
    using System.Collections.Generic;
    using System.IO;

    using ElvaRia.Upload.Accelerate.DataContracts;
    using ElvaRia.Upload.Accelerate.Extensions;
    using ElvaRia.Upload.Components;
    using ElvaRia.Upload.Components.Controller;
    using ElvaRia.Upload.Components.Controller.Database;

    /// <summary>
    /// Run state lives in the stopping field, which EndProcessTask writes and the conversion loop
    /// reads.
    /// </summary>
    public class FileConversionProcessController : ProcessControllerInThreadPool
    {
        #region Fields

        bool disposed;

        /// <summary>
        /// The flag is polled only between the convert, validate and archive steps, so a conversion
        /// or archive that is already running finishes before a stop takes effect.
        /// </summary>
        private bool stopping;

        #endregion Fields

        #region Constructors

        public FileConversionProcessController(IServiceProvider parentProvider)
            : base(parentProvider)
        {
            this.stopping = false;
        }

        #endregion Constructors

        #region Methods

        protected override void BeginProcessTask()
        {
            // Cleared before each run so that a stop requested during an earlier run does not
            // cancel the new one at its first check.
            this.stopping = false;
            ConvertAllFiles();
        }

        protected override void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                this.disposed = true;
            }

            base.Dispose(disposing);
        }

        protected override void EndProcessTask()
        {
            // Does not interrupt work in progress; ConvertAllFiles sees the flag at its next check
            // and throws out of the loop.
            this.stopping = true;
        }

        /// <summary>
        /// 主要流程。
        /// </summary>
        private void ConvertAllFiles()
        {
            IEnumerable<RepositoryFileInfo> repositoryFiles = GetRepositoryFiles();

            foreach (RepositoryFileInfo repositoryFile in repositoryFiles)
            {
                string resultFilePath = null;

                try
                {
                    // Checked before converting, after converting and after archiving; a raised
                    // flag aborts the whole pass, not just this file.
                    if (this.stopping)
                    {
                        throw new OperationCanceledException();
                    }

                    FileConversionPara conversionPara = this.ConvertFile(repositoryFile);

                    if (this.stopping)
                    {
                        throw new OperationCanceledException();
                    }

                    resultFilePath = conversionPara.DestinationFilePath;
                    // A null, missing or zero-length output skips archiving without logging, and
                    // the finally block still resets progress.
                    if (!this.IsFileValid(resultFilePath))
                    {
                        continue;
                    }

                    this.ArchiveFile(repositoryFile, resultFilePath);

                    if (this.stopping)
                    {
                        throw new OperationCanceledException();
                    }
                }
                catch (OperationCanceledException ex)
                {
                    // Cancellation is rethrown so it ends the pass and skips the completion
                    // message. This catch comes before the general one so that cancellation is not
                    // logged as a file error.
                    throw ex;
                }
                catch (Exception ex)
                {
                    // Any other failure is logged with the file's URI, and the loop moves on to
                    // the next file.
                    ILogWriter logger = this.GetService<ILogWriter>();
                    logger.WriteError(ex, string.Format("unable to process file. {0}", repositoryFile.FileUri.ToString()), "{A4853D84-274C-4A10-ABC0-917DFA17C9D7}");
                }
                finally
                {
                    // Runs for every file, including the continue path and cancellation, so the
                    // next file starts with idle progress at zero percent.
                    ReleaseResource(repositoryFile);
                    ResetAllProgress();
                }
            }

            // Reached only when every file has been handled without cancellation.
            var fileSearchProgress = this.GetService<FileSearchProgress>();
            fileSearchProgress.Activity = "All sync process completed.";
        }

        /// <summary>
        /// 获取待同步的仓库文件列表。
        /// </summary>
        private IEnumerable<RepositoryFileInfo> GetRepositoryFiles()
        {
            FileSearchProgress fileSearchProgress = this.GetService<FileSearchProgress>();
            IFileSearcher fileSearcher = this.GetService<IFileSearcher>();
            FileSearchPara pathFindingPara = new FileSearchPara()
                {
                    ProgressInfo = fileSearchProgress
                };

            IEnumerable<RepositoryFileInfo> repositoryFiles =
                fileSearcher.GetFiles(pathFindingPara);
            return repositoryFiles;
        }

        private FileConversionPara ConvertFile(RepositoryFileInfo repositoryFile)
        {
            FileConversionProgress conversionProgress = this.GetService<FileConversionProgress>();
            IFileConverter converter = this.GetService<IFileConverter>();
            FileConversionPara conversionPara = new FileConversionPara()
            {
                FileInfo = repositoryFile,
                ProgressInfo = conversionProgress
            };

            converter.ConvertFile(conversionPara);

            return conversionPara;
        }

        /// <summary>
        /// Returns true only for an existing file of at least one byte; a null path, a missing file
        /// and a 0-byte file all give false.
        /// </summary>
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

        /// <summary>
        /// Errors in saving or reporting are logged here and not rethrown, so one failed archive
        /// does not stop the pass. The report is saved only after the cache save returns.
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
                logger.WriteError(ex, "Error occurred while archiving file.", "{05BBE4EC-1805-4EE3-8000-68EA0986641E}");
            }
        }

    
        /// <summary>
        /// 将同步的文件发送到主机并存入缓存区。
        /// </summary>
        /// <param name="filePath">文件的位置信息。</param>
        /// <param name="chapterId">The chapter Id.</param>
        /// <param name="checksum">The key for cache data selection.</param>
        /// <param name="location">The materials's resolution.</param>
        private void ArchiveFileToHost(string filePath, int chapterId, Guid checksum, DataLocations location)
        {
            ICacheDataManager cacheDataManager = this.GetService<ICacheDataManager>();

            FileInfo fileInfo = new FileInfo(filePath);
            long fileSize = fileInfo.Length;

            // FileShare.ReadWrite lets other handles keep the file open for reading or writing
            // while it is copied into the cache. The size read just above is passed along with the
            // stream.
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
            // The report carries the chapter ID, the resolution derived from the data location and
            // the Archived type, with no message.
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

        private void ReleaseResource(RepositoryFileInfo repositoryFile)
        {
            //不清除本地缓存
        }     

        private void ResetAllProgress()
        {
            // Conversion Progress.
            FileConversionProgress conversionProgress = this.GetService<FileConversionProgress>();
            // Clearing the exception and state along with the percentage keeps a failure on one
            // file from showing against the next.
            conversionProgress.Exception = null;
            conversionProgress.Percentage = 0;
            conversionProgress.ConversionState = FileConversionStates.Idle;

            // Upload Progress.
            FileUploadProgress uploadProgress = this.GetService<FileUploadProgress>();
            uploadProgress.Exception = null;
            uploadProgress.Percentage = 0;
            uploadProgress.UploadState = FileUploadStates.Idle;
        }

    
        #endregion Methods
    }
}
