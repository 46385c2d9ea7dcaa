/*
 * Queues download tasks for records keyed by tracking code and runs them on one background thread
 * that polls once per second. QueueItem builds an ExchangeDownloadTask and stores it in a locked
 * dictionary. The polling loop removes tasks marked ended, tells the record manager, and starts
 * waiting tasks until MaximumProcessingItems are running. The tasks' completed and aborted events
 * copy their last progress into a second dictionary, so GetItemProgress can still answer after a
 * task has been removed. The log writer, record manager and resource manager are looked up through
 * a ServiceContainer built on the parent provider, and disposal stops the thread and every task
 * still listed.
 */
using ElvaRia.Components.CommonFolder;
using ElvaRia.IO;
using ElvaRia.Upload.Components;
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Net;
using System.Threading;

namespace ElvaRia.Library.DownloadService.Host.Controllers
{
	internal class LocalExchangeDownloadManager : IDisposable, IServiceProvider, IDownloadManager
    {
		#region Fields
		bool disposed;
		private ServiceContainer services;
		
		/// <summary>
		/// Volatile so the polling loop and the public methods see the flag set by
		/// StopDownloadManager without taking a lock; once it is true, queueing, progress queries,
		/// resource requests and cancels return early.
		/// </summary>
		private volatile bool _stopping;
		
		/// <summary>
		/// Guards _downloadItemList only; the progress dictionary is locked on itself instead.
		/// </summary>
		private readonly object _accessLocker;
		private Thread _downloadManagerThread;
		/// <summary>
		/// Queued and running tasks by tracking code; an entry stays until the loop sees
		/// ProcessEnded and removes it.
		/// </summary>
		private Dictionary<string, ExchangeDownloadTask> _downloadItemList;
		/// <summary>
		/// Count of started tasks not yet removed; it is changed only on the polling thread and
		/// clamped at zero when decremented.
		/// </summary>
		private int _currentRunningTaskCount;
		/// <summary>
		/// Final progress copies of completed or aborted tasks, kept after the task has left
		/// _downloadItemList.
		/// </summary>
		private Dictionary<string, ProcessProgress> _downloadItemProgressList;
		#endregion

		#region IDispose
		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// The explicit and finalizer paths run the same steps; exceptions from stopping or from
		/// disposing the container are swallowed so that disposed is still set and a second call
		/// does nothing.
		/// </summary>
		protected virtual void Dispose(bool disposing)			
		{
			if (!disposed)
			{
				try
				{
					StopDownloadManager();
				}
				catch{}

				try
				{
					this.services.Dispose();
				}
				catch{}
				
				disposed = true;
			}
		}
		#endregion

		#region IServiceProvider
		object IServiceProvider.GetService(Type serviceType)
		{
			if (services != null)
				return services.GetService(serviceType);
			return null;
		}
		#endregion

		#region Constructor & Destructor
		
		/// <summary>
		/// The polling thread starts here, before the limits and BinaryDirPath are assigned; while
		/// MaximumProcessingItems keeps its default of 0 the loop starts no task, and while
		/// MaximumWaitingItems is 0 nothing can be queued.
		/// </summary>
		public LocalExchangeDownloadManager(IServiceProvider parentProvider)
		{				
			this.services = new ServiceContainer(parentProvider);

			_accessLocker = new object();
			_downloadItemList = new Dictionary<string, ExchangeDownloadTask>();
			_downloadItemProgressList = new Dictionary<string, ProcessProgress>();
			_downloadManagerThread = new Thread(PerformDownloadTask);
			_downloadManagerThread.IsBackground = true;
			_downloadManagerThread.Start();
		}

		~LocalExchangeDownloadManager()
		{
			Dispose(false);
		}

		#endregion
		#region oveload

		#region Methods
		/// <summary>
		/// Gives the loop 1.5 seconds to notice _stopping after its current sleep, aborts the
		/// thread if it has not ended, then stops and disposes whatever tasks remain.
		/// </summary>
		private void StopDownloadManager()
		{
			_stopping = true;

			if (!_downloadManagerThread.Join(1500))
				_downloadManagerThread.Abort();

			StopAllProcessingItems();
		}

		/// <summary>
		/// Accepts only records whose RemoteId parses as an unsigned 64-bit number: "12345" passes,
		/// while "-1" or "abc" fails.
		/// </summary>
		private bool IsValidRecord(RecordContent record)
		{
			if (record == null || string.IsNullOrWhiteSpace(record.RemoteId))
				return false;

			UInt64 tryParseValue = 0UL;
			
			return (UInt64.TryParse(record.RemoteId, out tryParseValue));
		}

		/// <summary>
		/// Each pass works on a copy of the dictionary values taken under the lock, so QueueItem
		/// can add entries meanwhile; anything added during a pass is handled on the next one.
		/// </summary>
		private void PerformDownloadTask()
		{
			while (!_stopping)
			{
				List<ExchangeDownloadTask> downloadTaskList = null;
				lock (_accessLocker)
				{
					downloadTaskList = _downloadItemList.Values.ToList<ExchangeDownloadTask>();
				}

				if (downloadTaskList != null && downloadTaskList.Count > 0)
				{

					// The query is deferred and is evaluated over the snapshot once by Count() and
					// again by the foreach.
					var readyToRemoveList = from task in downloadTaskList
											where task.ProcessEnded
											select task;
					if (readyToRemoveList != null && readyToRemoveList.Count() > 0)
					{
						foreach (ExchangeDownloadTask readyToRemoveItem in readyToRemoveList)
						{
							if (readyToRemoveItem != null)
							{
								lock (_accessLocker)
									_downloadItemList.Remove(readyToRemoveItem.RecordDetail.TrackingCode);
								
								LocalExchangeRecordManager manager = this.GetService<IRecordManager>() as LocalExchangeRecordManager;
								if (manager != null)
									manager.DeleteDownloadingItem(readyToRemoveItem.RecordDetail.TrackingCode);

								// Only tasks that were started counted toward the running total,
								// so only their removal frees a slot.
								if (readyToRemoveItem.ProcessHasStarted)
								{
									_currentRunningTaskCount--;
									if (_currentRunningTaskCount < 0)
										_currentRunningTaskCount = 0;
								}
								
								readyToRemoveItem.Dispose();
							}
						}
					}
					// Starts not-yet-started tasks whose status still has the InProcess bit, in
					// snapshot order, until the running count reaches the limit; with a limit of 2
					// and one task running, only the first waiting task starts this pass.
					var downloadingItems = from task in downloadTaskList
										   where !task.ProcessHasStarted && (((int)task.CurrentProgress.Status & (int)ProcessStatus.InProcess) > 0)
										   select task;

					if (downloadingItems != null)
					{
						if (downloadingItems.Count() > 0)
						{
							foreach (ExchangeDownloadTask item in downloadingItems)
							{
								if (_currentRunningTaskCount >= MaximumProcessingItems)
									break;
								item.Start(false);
								item.ProcessHasStarted = true;
								_currentRunningTaskCount++;
							}
						}
					}
				}
				Thread.Sleep(1000);
			}
		}

		/// <summary>
		/// Returns null when stopping, for a null record, or when the dictionary already holds
		/// MaximumWaitingItems entries; with 10 allowed and 10 queued, an eleventh record is
		/// dropped and QueueItem returns quietly. The initial InProcess, Waiting and Normal status
		/// makes the loop treat the task as ready to start.
		/// </summary>
		private ExchangeDownloadTask CreateNewDownloadProcess(RecordContent record)
		{
			if (_stopping)
				return null;

			if (record == null)
				return null;

			lock (_accessLocker)
			{
				if (_downloadItemList.Count >= MaximumWaitingItems)
					return null;
			}

			ExchangeDownloadTask processingTask = new ExchangeDownloadTask(this)
			{
				BinaryDirPath = this.BinaryDirPath,
				RecordDetail = record,
				CurrentProgress =
				{
					Status = ProcessStatus.InProcess | ProcessStatus.Waiting | ProcessStatus.Normal
				}
			};

			// The completed and aborted handlers set ProcessEnded, which is what lets the loop
			// remove and dispose the task.
			processingTask.ProcessStarted += new EventHandler(downloadTask_ProcessStarted);
			processingTask.ProcessAborted += new EventHandler<ProcessAbortedEventArgs>(downloadTask_ProcessAborted);
			processingTask.ProcessCompleted += new EventHandler(downloadTask_ProcessCompleted);

			return processingTask;
		}

		/// <summary>
		/// Runs from StopDownloadManager after the polling thread has ended or been aborted.
		/// </summary>
		private void StopAllProcessingItems()
		{
			if (_downloadItemList.Count > 0)
			{
				foreach (var item in _downloadItemList)
				{
					item.Value.Stop();
					item.Value.Dispose();
				}
				_downloadItemList.Clear();
			}
		}

		/// <summary>
		/// Removes the folder named by the upper-cased remote id under the shared exchange folder,
		/// plus the .xml file beside it; any failure is logged rather than thrown.
		/// </summary>
		private void DeleteFiles(string assetRemoteId)
		{
			try
			{
				string dirPath = Path.Combine(LongPath.Combine(this.BinaryDirPath, "Shared", ExchangeFolder.Instance.Path), assetRemoteId.ToUpper());
				string xmlMetdataFilePath = dirPath + ".xml";

				if (Directory.Exists(dirPath))
					Directory.Delete(dirPath, true);
				File.Delete(xmlMetdataFilePath);
			}
			catch (Exception exception)
			{
				IWriter logWriter = this.GetService<IWriter>();
				if (logWriter != null)
					logWriter.Write(exception, null, "{A200E2EC-864F-4D22-AFA1-656AE8DA4AD3}");
			}
		}

		/// <summary>
		/// Stores a copy of status, progress and message rather than the task's own object, so the
		/// saved entry is a separate object from the task's progress; a tracking code queued again
		/// overwrites its earlier entry.
		/// </summary>
		private void AddOrUpdateDownloadItemProgress(string trackingCode, ProcessProgress currentProgress)
		{
			try
			{
				ProcessProgress p = new ProcessProgress();
				p.Status = currentProgress.Status;
				p.Progress = currentProgress.Progress;
				p.Message = currentProgress.Message;

				lock (_downloadItemProgressList)
				{
					if (_downloadItemProgressList.ContainsKey(trackingCode) == false)
						_downloadItemProgressList.Add(trackingCode, p);
					else
						_downloadItemProgressList[trackingCode] = p;
				}
			}
			catch (Exception exception)
			{
				IWriter logWriter = this.GetService<IWriter>();
				if (logWriter != null)
					logWriter.Write(exception, null, "{F0DE35D8-F207-4175-A5AF-82A3D80205B5}");
			}
		}

		#endregion

		#region ProcessTask Events
		void downloadTask_ProcessStarted(object sender, EventArgs e)
		{
		}

		/// <summary>
		/// Saves final progress, marks the task ended so the loop removes it, and deletes its
		/// files; then picks a log message by comparing the exception text case-insensitively, with
		/// a connection hint when the inner exception is a WebException.
		/// </summary>
		void downloadTask_ProcessAborted(object sender, ProcessAbortedEventArgs e)
		{
			IWriter logWriter = null;
			try
			{
				logWriter = this.GetService<IWriter>();
				
				ExchangeDownloadTask myTask = (ExchangeDownloadTask)sender;
				if (myTask != null)
				{
					AddOrUpdateDownloadItemProgress(myTask.RecordDetail.TrackingCode, myTask.CurrentProgress);

					myTask.ProcessEnded = true;
					DeleteFiles(myTask.RecordDetail.RemoteId);
					
				}

				if (logWriter != null)
				{
					if (String.Compare(e.Exception.Message, "The CLK installation operation was cancelled by user", true) == 0)
					{
						string message = String.Format("{0} for Exchange video with title \"{1}\"", e.Exception.Message, myTask.RecordDetail.Title);
						logWriter.Write(null, message, "{F3B88CE2-73FE-4FCB-962A-8CC2E4749E4F}");
					}
					else if (String.Compare(e.Exception.Message, "The download operation was cancelled by user", true) == 0)
					{
						string message = String.Format("{0} for Exchange video with title \"{1}\"", e.Exception.Message, myTask.RecordDetail.Title);
						logWriter.Write(null, message, "{F8892A1C-3903-4D7E-BF88-20CA7CF47C5C}");
					}
					else if ((e.Exception.InnerException != null) && (e.Exception.InnerException.GetType() == typeof(WebException)))
					{
						string message = String.Format("Unable to connect to the remote server to download the Exchange video with title \"{0}\"\r\nPlease check the proxy settings if exists and then make sure the internet connection is available.", myTask.RecordDetail.Title);
						logWriter.Write(null, message, "{799DF3E1-0D11-49D9-A262-A4ED96733745}");
					}
					else
						logWriter.Write(e.Exception, "Error occurs while downloading and installing the exchange content", "{CCAD0D37-650D-40CC-963D-04D33A7E0227}");
				}

			}
			catch (Exception exception)
			{
				if (logWriter != null)
					logWriter.Write(exception, "Error occurs in ProcessAborted event handler", "{A9F9AFD4-0A4D-41A6-82ED-AE860279E5D1}");
			}
		}

		/// <summary>
		/// Saves final progress and marks the task ended; unlike the abort path, downloaded files
		/// are kept.
		/// </summary>
		void downloadTask_ProcessCompleted(object sender, EventArgs e)
		{
			try
			{
				ExchangeDownloadTask myTask = (ExchangeDownloadTask)sender;
				if (myTask != null)
				{
					AddOrUpdateDownloadItemProgress(myTask.RecordDetail.TrackingCode, myTask.CurrentProgress);

					myTask.ProcessEnded = true;
				}
			}
			catch (Exception exception)
			{
				IWriter logWriter = this.GetService<IWriter>();
				if (logWriter != null)
					logWriter.Write(exception, null, "{65B80987-AF61-4CDD-81A6-3864F49A4175}");
			}
		}
		#endregion

		#region IDownloadManager
		public string BinaryDirPath { get; set; }

		public int MaximumProcessingItems { get; set; }

		public int MaximumWaitingItems { get; set; }

		/// <summary>
		/// For a tracking code already queued, the new task is disposed and the existing one kept,
		/// yet the record manager is told about the code in both cases.
		/// </summary>
		void IDownloadManager.QueueItem(RecordContent record)
		{
			if (_stopping)
				return;

			if (record == null)
				return;

			if (!IsValidRecord(record))
				return;

			ExchangeDownloadTask downloadTask = CreateNewDownloadProcess(record);
			if (downloadTask == null)
				return;
			
			lock (_accessLocker)
			{
				if (false == _downloadItemList.ContainsKey(record.TrackingCode))
					_downloadItemList.Add(record.TrackingCode, downloadTask);
				else
				{
					downloadTask.Dispose();
					downloadTask = null;
				}
			}
			LocalExchangeRecordManager manager = this.GetService<IRecordManager>() as LocalExchangeRecordManager;
			if (manager != null)
				manager.AddDownloadingItem(record.TrackingCode);
		}

		/// <summary>
		/// Returns null while stopping or for a null record, ProcessProgress.Empty for an invalid
		/// id, the live progress of a listed task, otherwise the saved copy, or null for a code
		/// never seen.
		/// </summary>
		ProcessProgress IDownloadManager.GetItemProgress(RecordContent record)
		{
			ProcessProgress p = null;
			if (_stopping)
				return null;

			if (record == null)
				return null;

			if (!IsValidRecord(record))
				return ProcessProgress.Empty;

			ExchangeDownloadTask targetTask;
			lock (_accessLocker)
			{
				_downloadItemList.TryGetValue(record.TrackingCode, out targetTask);
			}
			if (targetTask != null)
			{
				p = targetTask.CurrentProgress;
			}
			else
			{
				lock (_downloadItemProgressList)
				{
					_downloadItemProgressList.TryGetValue(record.TrackingCode, out p);
				}
			}
			
			return p;
		}

		/// <summary>
		/// Returns null while stopping; otherwise hands the URI to the resource manager from the
		/// service container.
		/// </summary>
		Stream IDownloadManager.GetRemoteResource(Uri resourceUri)
		{
			if (this._stopping)
				return null;

			IResourceManager manager = this.GetService<IResourceManager>();
			return manager.GetResourceStream(resourceUri);
		}

		/// <summary>
		/// Reports success whether or not a task is found. A found task gets Abort status and a
		/// stop request, and is marked ended only if its status had the InProcess bit, so the loop
		/// removes it on its next pass.
		/// </summary>
		bool IDownloadManager.CancelItem(RecordContent record)
		{
			bool success = false;
			if (_stopping)
				return success;

			if (record == null)
				return success;

			ExchangeDownloadTask targetTask;
			lock (_accessLocker)
			{
				_downloadItemList.TryGetValue(record.TrackingCode, out targetTask);
			}
			if (targetTask != null)
			{
				if ((targetTask.CurrentProgress.Status & ProcessStatus.InProcess) > 0)
					targetTask.ProcessEnded = true;

				targetTask.CurrentProgress.Status = ProcessStatus.Abort;
				targetTask.RequestToStop();
				success = true;
			}
			else
				success = true;

			return success;
		}

		#endregion
		#endregion
	}
}
