using System;
using System.Net;
using System.Threading;
using System.ComponentModel;
using System.Net.NetworkInformation;
using System.Reflection; // For CvLogger users to target the reflection strack trace.
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Components.Net.Download
{
	/// <summary>
	/// Downloader for CDS project video file.
	/// </summary>
	public class VideoDownloader : Downloader
	{
		#region Declarations
		private WebClient _client;
		private ManualResetEvent _handle;
		private volatile bool _downloadAborted;
		private Timer _downloadTimer = null;
		private bool _abortedByTimeout = false;
		private DateTime _lastUpdateTime = DateTime.MinValue;
		#endregion

		#region Initializers
		~VideoDownloader()
		{
			if(_downloadTimer != null)
			{
				_downloadTimer.Dispose();
				_downloadTimer = null;
			}

			if (_client != null)
			{
				_client.Dispose();
				_client = null;
			}
		}

		/// <summary>
		/// Initialize a new instance of VideoDownloader class.
		/// </summary>
		/// <param name="videoDownloadLink">The download link.</param>
		/// <param name="savePath">The path where the file will be saved to.</param>
		public VideoDownloader(string videoDownloadLink, string savePath) : base(videoDownloadLink, savePath)
        {
		}
		#endregion
		
		#region Public methods
		/// <summary>
		/// Start to download file from the server.
		/// </summary>
		public override void Execute()
		{
			// Execute blocks on this handle until the completed handler sets it, so a completion
			// event must always arrive or the caller waits forever.
			_handle = new ManualResetEvent(false);
			_client = new WebClient();
			_client.Proxy = Proxy;
			_client.DownloadFileCompleted += new AsyncCompletedEventHandler(WebClient_DownloadFileCompleted);
			_client.DownloadProgressChanged += new DownloadProgressChangedEventHandler(DownloadProgressCallback);
			OnDownloadStarted(EventArgs.Empty);

			// Set download timer to check whether the download connection is timed out.
			_downloadTimer = new Timer(OnDownloadTimerCallback, null, ConnectionTimeout * 1000, ConnectionTimeout * 1000);
			// _lastUpdateTime starts at DateTime.MinValue, so if no progress arrives before the
			// first tick the timer treats the download as timed out.
			_client.DownloadFileAsync(new Uri(this.VideoDownloadLink), this.SavePath);
			_handle.WaitOne();
			_handle.Close();
			// Abort, an error or a timeout set _downloadAborted, so the finished event is raised
			// only for a download that ran to completion.
			if (!_downloadAborted)
			{
				OnDownloadFinished(EventArgs.Empty);
			}
		}

		/// <summary>
		/// Abort the download task.
		/// </summary>
		public override void Abort()
		{
			// Set before CancelAsync so progress callbacks arriving during cancellation stop
			// raising progress events.
			_downloadAborted = true;
            if (_client != null)
            {
                _client.CancelAsync();
            }
		}
		#endregion

		#region Private methods
		private void WebClient_DownloadFileCompleted(object sender, AsyncCompletedEventArgs e)
		{
			// A timeout abort has already stored its own TimeoutException; the cancellation result
			// must not overwrite it with null.
			if (!_abortedByTimeout)
			{
				this.Error = e.Error;
			}

			// Stop the download timer when the download is completed, cancelled or errored.
			if (_downloadTimer != null)
			{
				// The timer is paused rather than disposed because the finalizer disposes it.
				_downloadTimer.Change(Timeout.Infinite, Timeout.Infinite);
			}
			
			// A timeout also cancels the client, but it was already reported as an exception, so
			// it is not reported again as a cancellation.
			if (e.Cancelled && !_abortedByTimeout)
			{
				OnDownloadCancelled(EventArgs.Empty);
			}
			else if(e.Error != null && !_abortedByTimeout)
			{
				// Marks the download aborted so Execute skips the finished event after an error.
				_downloadAborted = true;
				OnDownloadExceptionThrown(e);
			}

			if (_handle != null)
			{
				// Releases the thread waiting in Execute; this runs on every outcome.
				_handle.Set();
			}
		}

		// This method will be executed in a new thread.
		private void DownloadProgressCallback(object sender, DownloadProgressChangedEventArgs e)
		{
            // Refreshed even after abort so the timeout check sees activity while cancellation
            // completes.
            _lastUpdateTime = DateTime.Now;

			if (!_downloadAborted)
			{
				OnProgressChanged(e);
			}
		}

		// This method will be executed in a new thread.
		private void OnDownloadTimerCallback(object state)
		{
			// Indicate the download is aborted if the last update of progress is beyond the 
			// connection timeout time period.
            if (_lastUpdateTime + new TimeSpan(TimeSpan.TicksPerSecond*ConnectionTimeout) < DateTime.Now)
			{
				// Set before Abort so the completed handler, fired by CancelAsync, keeps this
				// error and raises no cancel event.
				_abortedByTimeout = true;
				TimeoutException exception = new TimeoutException(string.Format("The download operation failed due to timeout. The connection attempt lasted for a time span of {0} seconds.", ConnectionTimeout));
				AsyncCompletedEventArgs arg = new AsyncCompletedEventArgs(exception, false, null);
				this.Error = exception;
				this.Abort();
				OnDownloadExceptionThrown(arg);
			}
		}		
		#endregion
	}

	/// <summary>
	/// Represents a video file which was downloaded when the application is initializing.
	/// </summary>
	public class OnlineVideoFile
	{
		/// <summary>
		/// Represents the download link of the video.
		/// </summary>
		public string DownloadLink { get; set; }
		/// <summary>
		/// Represents the location where the video has been downloaded to.
		/// </summary>
		public string FilePath { get; set; }
		/// <summary>
		/// Represents the checksum of the chapter, for which the movie checksum can be ensured.
		/// </summary>
		public string ChapterChecksum { get; set; }
		/// <summary>
		/// Represents the resolution of the video.
		/// </summary>
		public string Resolution { get; set; }
	}
}
