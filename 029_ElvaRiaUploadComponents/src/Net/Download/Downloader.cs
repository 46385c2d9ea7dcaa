/*
 * Abstract base for downloads built on WebClient: it fixes the source link and save path at
 * construction, starts ConnectionTimeout at 60 and Error at null, and declares Execute and Abort
 * for subclasses to implement. The protected On* methods are the only way to raise the five
 * events, so start, progress, finish, cancel and error notifications all come from subclass code.
 */
using System;
using System.Net;

namespace ElvaRia.Upload.Components.Net.Download
{
    public abstract class Downloader : WebClient
    {
        private const int DEFAULT_TIMEOUT = 60;

        public event EventHandler DownloadFinished;
        public event EventHandler DownloadStarted;
        public event EventHandler DownloadCancelled;

        public event EventHandler<DownloadProgressChangedEventArgs> ProgressChanged;

        public event EventHandler<System.ComponentModel.AsyncCompletedEventArgs> DownloadExceptionThrown;

        public abstract void Execute();
        public abstract void Abort();

        public string SavePath { get; private set; }

        public string VideoDownloadLink { get; private set; }

        public int ConnectionTimeout { get; set; }

        public Exception Error { get; set; }

        public string FileExtension { get; set; }

        public FileType DownloadFileType { get; set; }

        public int TotalTasks { get; set; }

        public int CurrentTaskSequenceId { get; set; }

        /// <summary>
        /// SavePath and VideoDownloadLink have private setters, so the values passed here stay
        /// fixed for the object's life.
        /// </summary>
        protected Downloader(string videoDownloadLink, string savePath)
        {
            VideoDownloadLink = videoDownloadLink;
            SavePath = savePath;
            ConnectionTimeout = DEFAULT_TIMEOUT;
            Error = null;
        }

        protected void OnDownloadFinished(EventArgs e)
        {
            // The null-conditional call makes raising an event with no subscribers a no-op, and
            // the same holds for each On* method below.
            DownloadFinished?.Invoke(this, e);
        }

        protected void OnDownloadStarted(EventArgs e)
        {

            DownloadStarted?.Invoke(this, e);
        }

        protected void OnDownloadCancelled(EventArgs e)
        {
            DownloadCancelled?.Invoke(this, e);
        }

        protected void OnProgressChanged(DownloadProgressChangedEventArgs e)
        {
            ProgressChanged?.Invoke(this, e);
        }

        protected void OnDownloadExceptionThrown(System.ComponentModel.AsyncCompletedEventArgs e)
        {
            DownloadExceptionThrown?.Invoke(this, e);
        }
    }
}
