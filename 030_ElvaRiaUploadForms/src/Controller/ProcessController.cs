using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Controller.Files;
using ElvaRia.Upload.Components.Conversion;
using ElvaRia.Upload.Components.Data;
using ElvaRia.Upload.Components.Net;
using ElvaRia.Upload.Forms.Controller.Database;
using ElvaRia.Upload.Forms.Controller.Files;
using ElvaRia.Upload.Forms.Models;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Forms.Controller
{
    /// <summary>
    /// Runs the task of the link panel (ProcessorContext.Task) on the chapters of RecordInfo, one
    /// after the other on a worker thread, and keeps the chapter and record states current:
    /// <list type="bullet">
    /// <item>ElvaRia Online, and its mobile (ElvaRiaHome) and tablet versions: each chapter is
    /// converted to MP4 for the location (CaptureAndConvertUtility) and uploaded to ElvaRia Online
    /// (CaptureAndConvertUtility -cmd upload); then the files are recorded as synced and, for
    /// Online, the record is synchronised and its links fetched.</item>
    /// <item>ElvaRia Wireless: each chapter is converted and put into the local cache (the
    /// IOnlineDataArchiver); then the wireless links are made against the cache server.</item>
    /// <item>Encoding service: each chapter is encoded into WMV (CvMediaWmvEncoder) after its
    /// original is backed up.</item>
    /// </list>
    /// The record ends Completed, Aborted or Cancelled, each together with Stopped.
    /// </summary>
    class ProcessController : ProcedureControllerBase
    {
        /// <summary>
        /// x264, which the conversion helper runs through ffmpeg.
        /// </summary>
        private const int H264_ENCODER_MODE = 3;
        private const int ARCHIVE_TIMEOUT = 10 * 60 * 1000;
        private const int STEP_END_TIMEOUT = 60 * 1000;

        private readonly object currentLock = new object();
        private object currentStep;
        private volatile bool cancelled;
        private int recordId;

        public ProcessController(IServiceProvider parentProvider) : base(parentProvider)
        {
            this.DataLocation = DataLocations.MP4_240;
        }

        /// <summary>
        /// The location of the mobile or tablet version to make.
        /// </summary>
        public DataLocations DataLocation { get; set; }

        /// <summary>
        /// Encode again chapters already encoded into WMV.
        /// </summary>
        public bool OverwriteConvertedFiles { get; set; }

        public void BeginProcess(int recordId)
        {
            this.recordId = recordId;
            this.cancelled = false;
            if (this.RecordInfo != null)
                this.RecordInfo.Status = ProcessStatus.Running;
            this.Start(null);
        }

        /// <summary>
        /// Stops the step running (its helper process is ended); the remaining chapters are not
        /// started and the record ends Cancelled.
        /// </summary>
        public void EndProcess()
        {
            this.cancelled = true;
            object step;
            lock (this.currentLock)
                step = this.currentStep;
            var converter = step as CvConverter;
            if (converter != null)
                converter.Stop();
            var uploader = step as CvHomeUploader;
            if (uploader != null)
                uploader.Stop();
        }

        private LinkType Task
        {
            get
            {
                ProcessorContext context = this.GetService<ProcessorContext>();
                return context == null ? LinkType.None : context.Task;
            }
        }

        protected override void Run()
        {
            RecordDetails record = this.RecordInfo;
            ProcessStatus result = ProcessStatus.Completed;
            try
            {
                this.OnProcedureStarted(EventArgs.Empty);
                record.Stage = RecordStage.Conversion;
                record.Status = ProcessStatus.Running;

                using (var package = new ClkPackage())
                {
                    ModelInitializer.ReadRecord(this, package, this.recordId > 0 ? this.recordId : record.ID);
                    var chapters = package.Chapters.ToDictionary(c => c.ID);
                    foreach (ChapterDetails details in record.Chapters.Values.OrderBy(c => c.Number))
                    {
                        ClkPackage.Chapter chapter;
                        if (this.cancelled)
                        {
                            details.Status = ProcessStatus.Cancelled;
                            result = ProcessStatus.Cancelled;
                            continue;
                        }
                        if (!chapters.TryGetValue(details.ID, out chapter) || string.IsNullOrEmpty(chapter.Path) || !File.Exists(chapter.Path))
                        {
                            details.Stage = ChapterStage.Conversion;
                            details.Status = ProcessStatus.MissingFile;
                            result = ProcessStatus.Aborted;
                            continue;
                        }
                        // Library chapters are stored encrypted: the steps work on their plain copy.
                        string source = chapter.Extract();
                        try
                        {
                            if (!this.ProcessChapter(package, chapter, source, details))
                                result = this.cancelled ? ProcessStatus.Cancelled : ProcessStatus.Aborted;
                        }
                        finally
                        {
                            CvFileController.DeleteFileIfExists(source);
                        }
                    }

                    if (result == ProcessStatus.Completed)
                    {
                        record.Stage = RecordStage.Synchronization;
                        record.Status = ProcessStatus.Running;
                        this.FinishRecord(package, record);
                    }
                }
                this.Result.Successful = result == ProcessStatus.Completed;
                this.OnProcedureFinished(EventArgs.Empty);
            }
            catch (ThreadAbortException)
            {
                result = ProcessStatus.Cancelled;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{6E2F0B47-3A1D-4C58-9E26-7D40B1A8C5F3}");
                result = ProcessStatus.Aborted;
                this.OnProcedureAborted(new CvEventArgs(null, ex));
            }
            finally
            {
                record.Status = result | ProcessStatus.Stopped;
            }
        }

        private bool ProcessChapter(ClkPackage package, ClkPackage.Chapter chapter, string source, ChapterDetails details)
        {
            LinkType task = this.Task;
            if (task == LinkType.EncodingService)
                return this.EncodeChapter(chapter, source, details);

            DataLocations location = task == LinkType.ElvaRiaWireless ? DataLocations.ALL
                                   : task == LinkType.ElvaRiaOnline ? this.GetOnlineLocation(package)
                                   : this.DataLocation;

            details.Stage = ChapterStage.Conversion;
            CvMediaConvertAlternative converter = CvMediaConvertFactory.CreateConverter(source, CvState.CacheDataDirPath,
                chapter.Checksum, location, H264_ENCODER_MODE, ClkPackage.ObjectType.Video);
            converter.ExecutableDirPath = CvState.ExecutableDirPath;
            using (converter)
            {
                if (!this.RunStep(converter, converter.WaitForFinish, details, () => converter.Progress, () => File.Exists(converter.DestinationFilePath)))
                {
                    details.LogFilePath = converter.LogFilePath;
                    return false;
                }

                details.Stage = ChapterStage.Synchronization;
                if (task == LinkType.ElvaRiaWireless)
                    return this.ArchiveChapter(converter.DestinationFilePath, chapter, details);

                CvHomeUser user = this.GetService<CvHomeUser>() ?? CvState.HomeUser;
                using (var uploader = new CvAlternativeHomeUploader
                {
                    SourceFilePath = converter.DestinationFilePath,
                    Checksum = chapter.Checksum,
                    DataLocation = location,
                    ExecutableDirPath = CvState.ExecutableDirPath,
                    HomeAccountName = user == null ? null : user.UserName,
                    HomeAccountPassword = user == null ? null : user.Password
                })
                {
                    bool uploaded = this.RunStep(uploader, uploader.WaitForFinish, details, () => uploader.Progress, () => true);
                    if (!CvState.KeepConvertedFile)
                        CvFileController.DeleteFileIfExists(converter.DestinationFilePath);
                    return uploaded;
                }
            }
        }

        /// <summary>
        /// Backs up the original chapter (stored encrypted, as the backup is), then encodes its plain
        /// copy into WMV; an encoding already made is kept unless OverwriteConvertedFiles.
        /// </summary>
        private bool EncodeChapter(ClkPackage.Chapter chapter, string source, ChapterDetails details)
        {
            details.Stage = ChapterStage.Conversion;
            string destination = ModelInitializer.GetWmvFilePath(chapter.Checksum);
            FileBackupManager.BinaryDataDirPath = CvState.BinaryDataDirPath;
            using (var backupManager = new FileBackupManager())
                details.BackupFilePath = backupManager.BackupFile(chapter.Path, chapter.Checksum, true);
            if (File.Exists(destination) && !this.OverwriteConvertedFiles)
            {
                details.Progress = 100;
                details.Status = ProcessStatus.Completed;
                return true;
            }
            CvFileController.CreateDirectoryIfNotExists(Path.GetDirectoryName(destination));
            using (var encoder = new CvMediaWmvEncoder
            {
                SourceFilePath = source,
                DestinationFilePath = destination,
                ExecutableDirPath = CvState.ExecutableDirPath
            })
            {
                return this.RunStep(encoder, encoder.WaitForFinish, details, () => encoder.Progress, () => File.Exists(destination));
            }
        }

        /// <summary>
        /// Hands the converted chapter to the local cache and waits for the cache to report it.
        /// </summary>
        private bool ArchiveChapter(string convertedFilePath, ClkPackage.Chapter chapter, ChapterDetails details)
        {
            IOnlineDataArchiver archiver = this.GetService<IOnlineDataArchiver>();
            Guid checksum = new Guid(chapter.Checksum);
            bool archived = false;
            using (var done = new ManualResetEvent(false))
            {
                EventHandler<OnlineDataArchivingCompletedEventArgs> completed = (s, e) =>
                {
                    if (e.Para != null && e.Para.Source != null && e.Para.Source.Checksum == checksum) { archived = true; done.Set(); }
                };
                EventHandler<OnlineDataArchivingAbortedEventArgs> aborted = (s, e) =>
                {
                    if (e.Para != null && e.Para.Source != null && e.Para.Source.Checksum == checksum) done.Set();
                };
                archiver.OnlineDataArchivingCompleted += completed;
                archiver.OnlineDataArchivingAborted += aborted;
                try
                {
                    details.Status = ProcessStatus.Running;
                    this.ArchiveFile(convertedFilePath, false, checksum, DataLocations.ALL);
                    done.WaitOne(ARCHIVE_TIMEOUT);
                }
                finally
                {
                    archiver.OnlineDataArchivingCompleted -= completed;
                    archiver.OnlineDataArchivingAborted -= aborted;
                }
            }
            if (!CvState.KeepConvertedFile)
                CvFileController.DeleteFileIfExists(convertedFilePath);
            details.Progress = archived ? 100 : details.Progress;
            details.Status = archived ? ProcessStatus.Completed : (this.cancelled ? ProcessStatus.Cancelled : ProcessStatus.Aborted);
            return archived;
        }

        /// <summary>
        /// Starts a conversion or upload step, shows its progress while it runs and waits for it;
        /// the step succeeds when it was neither aborted nor cancelled and its check holds. A step
        /// reports how it ended from its process's exit handler, which may still run when its
        /// WaitForFinish returns, so the report is awaited too.
        /// </summary>
        private bool RunStep(IProcedureController step, Action waitForFinish, ChapterDetails details, Func<double> progress, Func<bool> succeeded)
        {
            Exception error = null;
            bool aborted = false;
            var ended = new ManualResetEvent(false);
            EventHandler onAborted = (s, e) =>
            {
                aborted = true;
                var args = e as CvEventArgs;
                if (args != null && args.Exception != null) error = args.Exception;
                ended.Set();
            };
            EventHandler onFinished = (s, e) => ended.Set();
            step.ProcedureAborted += onAborted;
            step.ProcedureFinished += onFinished;
            lock (this.currentLock)
                this.currentStep = step;
            details.Status = ProcessStatus.Running;
            using (var timer = new Timer(_ =>
            {
                double value = progress();
                if (value >= 0)
                    details.Progress = Math.Min(100, value);
            }, null, 500, 500))
            {
                try
                {
                    if (this.cancelled)
                        return false;
                    step.Start(null);
                    waitForFinish();
                    ended.WaitOne(STEP_END_TIMEOUT);
                }
                finally
                {
                    lock (this.currentLock)
                        this.currentStep = null;
                    step.ProcedureAborted -= onAborted;
                    step.ProcedureFinished -= onFinished;
                }
            }
            bool ok = !aborted && !this.cancelled && succeeded();
            if (ok)
            {
                details.Progress = 100;
                details.Status = ProcessStatus.Completed;
            }
            else
            {
                details.Status = this.cancelled || error is OperationCanceledException ? ProcessStatus.Cancelled : ProcessStatus.Aborted;
                if (error != null)
                    details.Description = error.Message;
            }
            return ok;
        }

        private DataLocations GetOnlineLocation(ClkPackage package)
        {
            var resolver = this.GetService<RecordResolutionResolver>();
            return resolver == null ? DataLocations.MP4_240 : resolver.GetHighestQualityLocation(package);
        }

        /// <summary>
        /// After every chapter: records the uploaded files as synced and marks the version made,
        /// or makes the record's links, by task.
        /// </summary>
        private void FinishRecord(ClkPackage package, RecordDetails record)
        {
            string[] checksums = package.Chapters.Select(c => c.Checksum).ToArray();
            var syncManager = this.GetService<RecordSyncManager>();
            switch (this.Task)
            {
                case LinkType.ElvaRiaHome:
                    syncManager.SaveRecordFileSyncInfo(record.ID, checksums, this.DataLocation);
                    if (record.MobileInfo != null) record.MobileInfo.Encoded = true;
                    break;
                case LinkType.ElvaRiaTablet:
                    syncManager.SaveRecordFileSyncInfo(record.ID, checksums, this.DataLocation);
                    if (record.TabletInfo != null) record.TabletInfo.Encoded = true;
                    break;
                case LinkType.ElvaRiaOnline:
                    syncManager.SaveRecordFileSyncInfo(record.ID, checksums, this.GetOnlineLocation(package));
                    syncManager.SyncRecord(package);
                    using (var generator = new HomeLinkGenerator(this))
                    {
                        if (generator.GenerateLinks(record.ID))
                        {
                            record.HomeLink = generator.HomeLink;
                            record.HomeEmbeddedLink = generator.HomeEmbeddedLink;
                        }
                    }
                    break;
                case LinkType.ElvaRiaWireless:
                    using (var linkController = new LinkController())
                    {
                        record.WirelessLink = linkController.GenerateWirelessLink(record.ID, LinkType.Direct);
                        record.WirelessEmbeddedLink = linkController.GenerateWirelessLink(record.ID, LinkType.LINKFLAG_WIRELESS_EMBED);
                    }
                    try
                    {
                        using (var generator = new CacheLinkGenerator(this))
                            generator.GenerateLinks(record.ID);
                    }
                    catch (Exception ex)
                    {
                        LoggerManager<CvLogger>.RecordMessage(ex, "The wireless links could not be saved to the library.", "{8A5D2C71-0E4B-4F93-B6D8-1C7E3A9F2B50}");
                    }
                    break;
                case LinkType.EncodingService:
                    record.EncodedInWmv = true;
                    break;
            }
        }
    }
}
