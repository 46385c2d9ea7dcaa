/*
 * Abstract base for a thread-pool process that fetches one record's content into a local file,
 * checks it, installs it and then removes the file. BeginProcessTask drives this by calling the
 * abstract hooks in a fixed order: get the path, check whether it is installed, download if not
 * complete, validate, install, delete. Subclasses can use SaveData to copy a stream in 64 KB
 * chunks while updating a ProcessProgress. Cancellation comes from two places: the stopping flag
 * set by EndProcessTask or Dispose, and the Closing status set by RequestToStop or
 * IDisplayer.Status. Progress, message and status written through IDisplayer are copied into
 * CurrentProgress.
 */
using System;
using System.IO;
using System.Net;
using ElvaRia.Components.CommonFolder;
using ElvaRia.Publisher.LiteDataStore;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller;
using ElvaRia.Exchange.Components;
using IDisplayer = ElvaRia.Components.CommonFolder.IDisplayer;

namespace ElvaRia.Library.DownloadService.Host.Controllers
{
    internal abstract class DownloadController : ProcessControllerInThreadPool, IDisplayer
    {
        const int BUFFER_SIZE = 64 * 1024;
        bool disposed = false;
        double _progressValue = 0.0;
        string _displayMessage;
        int _statusValue;

        /// <summary>
        /// The setting is in milliseconds and is turned into ticks. SaveData gives up on a source
        /// once it has returned no data for longer than this span.
        /// </summary>
        static readonly TimeSpan BUFFER_READ_TIME_OUT = new TimeSpan(TimeSpan.TicksPerMillisecond * Properties.Settings.Default.StreamReadTimeout);

        /// <summary>
        /// Cleared at the start of BeginProcessTask and set by EndProcessTask. It is checked after
        /// the hooks that can take long and after each chunk copied by SaveData.
        /// </summary>
        protected bool stopping = false;

        public string BinaryDirPath { get; set; }
        public RecordContent RecordDetail { get; set; }

        public bool ProcessEnded
        {
            get { return _processEnded; }
            set { if (_processEnded != value) { _processEnded = value; } }
        }

        public bool ProcessHasStarted
        {
            get { return _processStarted; }
            set { if (_processStarted != value) { _processStarted = value; } }
        }

        protected ProcessProgress _currentProgress;
        /// <summary>
        /// The lock guards only the reference itself; callers set Status, Progress and Message on
        /// the returned object without holding it.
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

        protected readonly object _syncLocker = new object();
        /// <summary>
        /// Guards _statusValue, which RequestToStop, IDisplayer.Status and the cancellation check
        /// in SaveData all share.
        /// </summary>
        protected readonly object _statusSyncLocker = new object();
        protected volatile bool _processEnded = false;
        protected volatile bool _processStarted = false;

        public DownloadController(IServiceProvider parentProvider)
            : base(parentProvider)
        {
            stopping = false;
            _currentProgress = new ProcessProgress();
        }

        /// <summary>
        /// Dispose(false) runs EndProcessTask, so a collected controller still raises the stopping
        /// flag.
        /// </summary>
        ~DownloadController()
        {
            Dispose(false);
        }

        protected abstract string GetDownloadFilePath();

        protected abstract bool IsContentInstalled(string filePath);

        protected abstract bool IsContentValid(string filePath);

        protected abstract bool IsDownloadCompleted(string filePath);

        protected abstract void DownloadContent(string filePath);

        protected abstract void InstallContent(string filePath);

        /// <summary>
        /// Progress is totalByteRead / size, capped at 1. For example, with size 200 KB, three full
        /// chunks give 192/200 = 0.96, and a fourth chunk gives 1. With size 0, the first written
        /// chunk already sets 1, so there is no division by zero. A null source returns at once
        /// without flushing.
        /// </summary>
        protected void SaveData(Stream source, Stream destination, Int64 size, ProcessProgress progress)
        {
            Int64 totalByteRead = 0;
            byte[] read = new byte[BUFFER_SIZE];
            DateTime? beginTime = null;

            if (source == null) { return; }

            // The first read is done here; every later read happens at the bottom of the loop,
            // after the previous chunk is written.
            int byteRead = source.Read(read, 0, BUFFER_SIZE);

            while (true)
            {
                if (byteRead > 0)
                {
                    int count = byteRead;
                    destination.Write(read, 0, count);

                    totalByteRead += count;
                    if (totalByteRead > size) { progress.Progress = 1; }
                    else { progress.Progress = (totalByteRead * 1.0) / size; }

                    // Both cancellation checks run only after a chunk with data has been written.
                    // The Closing path closes the destination before throwing, while the stopping
                    // path leaves it open.
                    lock (_statusSyncLocker)
                    {
                        if (_statusValue == IDisplayerStatus.Closing)
                        {
                            destination.Close();
                            throw new OperationCanceledException("The download operation was cancelled by user");
                        }
                    }

                    if (stopping)
                    {
                        throw new OperationCanceledException();
                    }
                }

                byteRead = source.Read(read, 0, BUFFER_SIZE);
                // An empty read starts a timer, and later empty reads keep looping until the
                // timeout passes. The loop then ends normally if the size is unknown (0) or was
                // reached, and otherwise it throws.
                if (byteRead <= 0)
                {
                    DateTime currentTime = DateTime.UtcNow;

                    if (beginTime == null)
                    {
                        beginTime = currentTime;
                    }

                    else
                    {
                        if (beginTime.Value + BUFFER_READ_TIME_OUT < currentTime)
                        {
                            if (size > 0 && totalByteRead < size)
                            {
                                throw new Exception("unable to get data from source.");
                            }
                            break;
                        }
                    }
                }

                else
                {
                    // Any read that returns data resets the idle timer, so the timeout measures
                    // only continuous silence.
                    beginTime = null;
                }
            }

            // Reached only when the source has stayed empty past the timeout without throwing.
            destination.Flush();
        }

        protected void DeleteFile(string filePath)
        {
            // Blank paths are ignored and every exception is swallowed, so cleanup can never fail
            // the process.
            if (string.IsNullOrWhiteSpace(filePath)) { return; }
            try
            {
                if (File.Exists(filePath))
                {
                    File.Delete(filePath);
                }
            }
            catch { }
        }

        protected override void BeginProcessTask()
        {
            stopping = false;
            CurrentProgress.Status = ProcessStatus.Started;

            RecordContent record = RecordDetail;

            // A record without a RemoteId fails before any hook is called.
            if (string.IsNullOrWhiteSpace(record.RemoteId))
            {
                throw new Exception("no remote id is found.");
            }

            string downloadedFile = GetDownloadFilePath();

            if (stopping)
            {
                throw new OperationCanceledException();
            }
            else if (IsContentInstalled(downloadedFile))
            {
                // When content is already installed, the leftover file is removed and the task
                // ends as Completed, skipping validation.
                DeleteFile(downloadedFile);
                CurrentProgress.Status = ProcessStatus.Completed;
                return;
            }
            else if (!IsDownloadCompleted(downloadedFile))
            {
                // A file that IsDownloadCompleted already accepts is reused without downloading;
                // it still goes through validation below.
                DownloadContent(downloadedFile);
                if (stopping)
                {
                    throw new OperationCanceledException();
                }
            }

            // post download verification
            if (!IsContentValid(downloadedFile))
            {
                // An invalid file is marked Ended and Failure and deleted, so the next run starts
                // a fresh download.
                CurrentProgress.Status = ProcessStatus.Ended | ProcessStatus.Failure;
                DeleteFile(downloadedFile);
                throw new Exception(string.Format("downloaded content is not valid. {0} ({1})", record.Title, record.RemoteId));
            }
            // Succeeded marks that validation passed; installation has not happened yet.
            CurrentProgress.Status = ProcessStatus.Succeeded;

            // Installation state is checked again, because it can change while the download runs.
            if (!IsContentInstalled(downloadedFile))
            {
                try { InstallContent(downloadedFile); }
                catch (Exception ex) { throw ex; }
                if (stopping)
                {
                    throw new OperationCanceledException();
                }
            }
            else
            {
                // this means another download process has installed the content in the middle of this process
                CurrentProgress.Status = ProcessStatus.Completed;
            }

            // Runs after installation and also when another process installed the content, so the
            // download file does not stay on disk.
            DeleteFile(downloadedFile);
        }

        protected override void EndProcessTask()
        {
            // Only the flag is set. Running work notices it at its next check, so stopping is not
            // immediate.
            stopping = true;
            return;
        }

        protected override void OnProcessStarted(EventArgs e)
        {
            // Assigning WebRequest.DefaultWebProxy affects every WebRequest in the process that
            // relies on the default proxy.
            IWebProxy proxy = ProxyUtil.GetCurrentProxySettings();
            WebRequest.DefaultWebProxy = proxy;
        }

        protected override void OnProcessAborted(ProcessAbortedEventArgs e)
        {
            ProcessProgress status = CurrentProgress;
            // OR keeps the status bits already present and adds Ended.
            status.Status |= ProcessStatus.Ended; // set the end of aborted process flag
            
            base.OnProcessAborted(e);
        }

        /// <summary>
        /// Requests that a download activity should be stopped
        /// </summary>
        /// <remarks>
        /// The stopping will not occurr immediately
        /// </remarks>
        public void RequestToStop() {
            // BeginProcessTask never reads _statusValue, so this request only takes effect inside
            // SaveData, after the next chunk is written.
            lock (_statusSyncLocker)
            {
                _statusValue = IDisplayerStatus.Closing;
            } 
        }

        protected override void Dispose(bool disposing)
        {
            // The disposing argument is not used; EndProcessTask runs at most once, whether
            // Dispose is called explicitly or from the finalizer.
            if (!disposed)
            {
                EndProcessTask();
                disposed = true;
            }
        }

        #region "IDisplayer members"

        /// <summary>
        /// Values are copied into CurrentProgress only when they change.
        /// </summary>
        double IDisplayer.Progress {
            get { return _progressValue; }
            set
            {
                if (_progressValue != value)
                {
                    _progressValue = value;
                    CurrentProgress.Progress = value;
                }
            }
        }

        string IDisplayer.Message
        {
            get { return _displayMessage; }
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
        /// The setter stores the integer and writes the same number, cast to ProcessStatus, into
        /// CurrentProgress. Setting Closing here cancels SaveData in the same way as RequestToStop.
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
    }
}
