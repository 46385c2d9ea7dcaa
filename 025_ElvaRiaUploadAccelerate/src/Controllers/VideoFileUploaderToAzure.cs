/*
 * Uploads one repository file through CvAlternativeHomeUploader and records the outcome on the
 * caller's progress object and in sync reports. UploadFile first asks FileSyncManager whether the
 * data already exists at the file's location, unless ReuploadIfExists forces an upload, and marks
 * an already-synced file complete without any transfer. Otherwise it configures the uploader from
 * the file info and the CvHomeUser service, then starts it and waits, so the call returns only
 * after the upload ends. The uploader's events update FileUploadProgress during the transfer. On
 * finish or abort the sync check is repeated to choose between success and failure, and each
 * outcome tries to write a SyncReport.
 */
using System;
using System.ComponentModel.Design;

using ElvaRia.Upload.Components;
using ElvaRiaPackageUtil;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Accelerate.Extensions;
using ElvaRia.Upload.Components.Net;
using ElvaRia.Upload.Accelerate.DataContracts;

namespace ElvaRia.Upload.Accelerate.Controllers
{
    internal class VideoFileUploaderToAzure :IDisposable, IServiceProvider, IFileUploader
    {
        private bool disposed;
        /// <summary>
        /// Child container over the parent provider. This object is also passed to FileUtil.GetFile
        /// as the service provider.
        /// </summary>
        private ServiceContainer services;

        #region IDisposable 成员

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    services.Dispose();
                }
                catch
                {
                }
                disposed = true;
            }
        }

        #endregion

        #region IServiceProvider 成员

        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            return null;
        }

        #endregion

        #region IFileUploader 成员

        void IFileUploader.UploadFile(FileUploadPara para)
        {
            bool isSync = this.IsFileSync(para);
            if (!isSync)
            {
                this.UploadVideoChapterToAzure(para);
            }
            else
            {
                FileUploadProgress progress = para.ProgressInfo;
                // Percentage runs from 0 at start to 1 when done. Here Completed is OR-ed into the
                // existing state flags, whereas the event handlers assign the state outright.
                progress.Percentage = 1;
                progress.UploadState |= FileUploadStates.Completed;
            }
        }

        #endregion

        /// <summary>
        /// When true, the sync check is skipped and every call uploads.
        /// </summary>
        public bool ReuploadIfExists { get; set; }

        public VideoFileUploaderToAzure(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
        }

        ~VideoFileUploaderToAzure()
        {
            Dispose(false);
        }

        private bool IsFileSync(FileUploadPara para)
        {
            if (this.ReuploadIfExists)
            {
                return false;
            }
            // Uses the same check that runs after an upload finishes: the upper-cased checksum and
            // the file's own location.
            FileSyncManager fileSyncManager = this.services.GetService<FileSyncManager>();
            Guid checksum = para.FileInfo.Checksum;
            DataLocations primaryDataLocation = para.FileInfo.Location;
            return fileSyncManager.IsDataSync(checksum.ToUpper(), true, primaryDataLocation);
        }

        private void UploadVideoChapterToAzure(FileUploadPara para)
        {
            string sourceFile = null;
            Guid sourceFileMd5 = default(Guid);
            DataLocations dataLocation = DataLocations.Jp;
            CvHomeUser user = this.services.GetService<CvHomeUser>();

            sourceFile = this.GetSourceFile(para);
            // GetSourceFileChecksum throws ArgumentException before any uploader is created if the
            // checksum is unset.
            sourceFileMd5 = this.GetSourceFileChecksum(para);
            dataLocation = this.GetDestinationDataLocation(para);
            using (CvAlternativeHomeUploader altUploader = new CvAlternativeHomeUploader())
            {
                // The parameters ride on Tag so the shared handlers can find the matching progress
                // object from the sender alone.
                altUploader.Tag = para;
                altUploader.Checksum = sourceFileMd5.ToUpper();
                altUploader.SourceFilePath = sourceFile;
                altUploader.DataLocation = dataLocation;
                altUploader.HomeAccountName = user.UserName;
                altUploader.HomeAccountPassword = user.Password;
                altUploader.MessageReceived += new EventHandler(altUploader_MessageReceived);
                altUploader.ProcedureStarted += new EventHandler(altUploader_ProcedureStarted);
                // Abort and finish share one handler, which picks the outcome by re-checking sync
                // rather than by which event fired.
                altUploader.ProcedureAborted += new EventHandler(altUploader_ProcedureFinished);
                altUploader.ProcedureFinished += new EventHandler(altUploader_ProcedureFinished);
                altUploader.Start(null);
                // Blocks until the upload ends, after which the using block disposes the uploader.
                // Progress changes only through the handlers.
                altUploader.WaitForFinish();
            }
        }

        private string GetSourceFile(FileUploadPara para)
        {
            // Resolves the local source path through FileUtil, with this object acting as the
            // service provider.
            return FileUtil.GetFile(para.FileInfo, this);
        }

        private Guid GetSourceFileChecksum(FileUploadPara para)
        {
            Guid sourceFileChecksum = para.FileInfo.Checksum;
            // An unset checksum is rejected because it is needed both to identify the upload and
            // to check sync afterwards.
            if (sourceFileChecksum == default(Guid))
            {
                throw new ArgumentException("no source file checksum is provided.");
            }
            return sourceFileChecksum;
        }

        private DataLocations GetDestinationDataLocation(FileUploadPara para)
        {
            return para.FileInfo.Location;
        }

        private void  altUploader_MessageReceived(object sender, EventArgs e)
        {
            try
            {
                CvAlternativeHomeUploader altUploader = (CvAlternativeHomeUploader)sender;
                FileUploadPara uploadPara = (FileUploadPara)altUploader.Tag;
                FileUploadProgress uploadProgress = uploadPara.ProgressInfo;

                // Each message refreshes the percentage from the uploader and resets the state to
                // Uploading. A message carrying an exception then switches the state to Aborted
                // and stores that exception.
                uploadProgress.Percentage = altUploader.Progress;
                uploadProgress.UploadState = FileUploadStates.Uploading;
                if (e is CvEventArgs)
                {
                    CvEventArgs ce = (CvEventArgs)e;
                    if (ce.Exception != null)
                    {
                        uploadProgress.Exception = ce.Exception;
                        uploadProgress.UploadState = FileUploadStates.Aborted;
                    }
                }
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                // Thread aborts are re-thrown. Any other failure is logged with a fixed tag and
                // goes no further than this handler.
                throw ex;
            }
            catch (Exception ex)
            {
                ILogWriter logWriter = this.services.GetService<ILogWriter>();
                logWriter.WriteError(ex, null, "{2571CEAE-DC81-4FCE-8AD9-E5740921C606}");
            }
        }

        private void altUploader_ProcedureStarted(object sender, EventArgs e)
        {
            try
            {
                CvAlternativeHomeUploader altUploader = (CvAlternativeHomeUploader)sender;
                FileUploadPara uploadPara = (FileUploadPara)altUploader.Tag;
                FileUploadProgress uploadProgress = uploadPara.ProgressInfo;

                uploadProgress.Percentage = 0;
                uploadProgress.UploadState = FileUploadStates.Uploading;
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                ILogWriter logWriter = this.services.GetService<ILogWriter>();
                logWriter.WriteError(ex, null, "{C6BB10BE-8321-418E-B369-F44308BDEDDC}");
            }
        }

        private void altUploader_ProcedureFinished(object sender, EventArgs e)
        {
            // Fetched before the try so the outer catch can log with it too.
            ILogWriter logWriter = this.services.GetService<ILogWriter>();
            try
            {
                CvAlternativeHomeUploader altUploader = (CvAlternativeHomeUploader)sender;
                FileUploadPara uploadPara = (FileUploadPara)altUploader.Tag;
                FileUploadProgress uploadProgress = uploadPara.ProgressInfo;

                //check if data is synchronized.
                Guid checksum = this.GetSourceFileChecksum(uploadPara);
                DataLocations primaryDataLocation = this.GetDestinationDataLocation(uploadPara);
                FileSyncManager fileSyncManager = this.services.GetService< FileSyncManager>();

                // Success is decided by the sync check alone, so an abort event whose data did
                // arrive is still reported as Completed.
                if (fileSyncManager.IsDataSync(checksum.ToUpper(), true,  primaryDataLocation))
                {
                    uploadProgress.Percentage = 1;
                    uploadProgress.UploadState = FileUploadStates.Completed;

                    try
                    {
                        // A failure to save the report is swallowed, so the Completed state
                        // already set stands.
                        this.SaveSuccessReport(uploadPara);
                    }
                    catch
                    {
                    }
                }
                else
                {
                    if (e is CvEventArgs)
                    {
                        CvEventArgs ce = (CvEventArgs)e;
                        // Thread aborts and cancellations count as Cancelled. Any other exception,
                        // or none at all, counts as Aborted.
                        if (ce.Exception is System.Threading.ThreadAbortException || ce.Exception is OperationCanceledException)
                        {
                            uploadProgress.UploadState = FileUploadStates.Cancelled;
                        }
                        else
                        {
                            uploadProgress.UploadState = FileUploadStates.Aborted;
                        }
                        logWriter.WriteError(ce.Exception, string.Format("error occurred while uploading file. {0}",uploadPara.FileInfo.FileUri.AbsoluteUri), "{B92F414B-479C-4617-B68B-750C00F69B8D}");

                        try
                        {
                            this.SaveFailReport(uploadPara, ce.Exception);
                        }
                        catch
                        {
                        }
                    }
                    else
                    {
                        // Without CvEventArgs there is no exception to classify, so the state is
                        // left as the handlers last set it. Only the log entry and the fail report
                        // are written.
                        logWriter.WriteError(null, string.Format("error occurred while uploading file. {0}", uploadPara.FileInfo.FileUri.AbsoluteUri), "{D3135A8D-AD2C-4961-AF5C-B63303FC71E1}");

                        try
                        {
                            this.SaveFailReport(uploadPara, null);
                        }
                        catch
                        {
                        }
                    }
                }
            }
            catch (System.Threading.ThreadAbortException ex)
            {
                throw ex;
            }
            catch (Exception ex)
            {
                logWriter.WriteError(ex, null, "{C6BB10BE-8321-418E-B369-F44308BDEDDC}");
            }
        }
        /// <summary>
        /// Writes a failed-upload report keyed by chapter and resolution. It returns without saving
        /// when the file info is missing, the chapter id is not positive, or there is no
        /// resolution.
        /// </summary>
        private void SaveFailReport(FileUploadPara para, Exception uploadEx)
        {
            RepositoryFileInfo fileInfo = para.FileInfo;
            if (fileInfo == null)
            {
                return;
            }
            int chapterId = fileInfo.GetChapterId();
            if (chapterId <= 0)
            {
                return;
            }

            string message = null;
            if (uploadEx != null)
            {
                // An exception whose message is "timeout" gives "Upload failed. timeout".
                message = string.Format("Upload failed. {0}", uploadEx.Message);
            }
            else
            {
                message = "Upload failed.";
            }


            FileResolutions? resolution = fileInfo.GetFileResolution();
            if (!resolution.HasValue)
            {
                return;
            }
            SyncReport report = new SyncReport
            {
                ChapterId = chapterId,
                Message = message,
                ReportType = SyncReportTypes.video_detection__upload__failed,
                Resolution = resolution.Value
            };
            ISyncReportManager reportManager = this.services.GetService<ISyncReportManager>();
            reportManager.SaveReport(report);
        }

        /// <summary>
        /// Mirrors SaveFailReport with the same guards, but uses the completed report type and no
        /// message.
        /// </summary>
        private void SaveSuccessReport(FileUploadPara para)
        {
            RepositoryFileInfo fileInfo = para.FileInfo;
            if (fileInfo == null)
            {
                return;
            }
            int chapterId = fileInfo.GetChapterId();
            if (chapterId <= 0)
            {
                return;
            }

            string message = null;

            FileResolutions? resolution = fileInfo.GetFileResolution();
            if (!resolution.HasValue)
            {
                return;
            }
            SyncReport report = new SyncReport
            {
                ChapterId = chapterId,
                Message = message,
                ReportType = SyncReportTypes.video_detection__upload__completed,
                Resolution = resolution.Value
            };
            ISyncReportManager reportManager = this.services.GetService<ISyncReportManager>();
            reportManager.SaveReport(report);
        }

    }
}
