/*
 * Polls the remote download service for the progress of watched records and copies the results
 * into the shared progress objects. Records join and leave a keyed watch list under a lock. The
 * first join registers a thread-pool wait that runs the update callback every 500 ms and also
 * whenever the event is signalled. A single interlocked flag prevents overlapping ticks and
 * concurrent registration. Dispose unregisters the wait and releases the event.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Linq;
using System.Threading;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.DownloadService.Client.Controllers
{
	public class RemoteRecordProgressManager
		: IDisposable, IServiceProvider, IRecordProgressManager
	{
		private bool disposed;
		private ServiceContainer services;
		private const int UPDATE_FREQUENCY = 500;
		private object accessLock;
		private Dictionary<string, RecordContent> monitoredProgressList;
		/// <summary>
		/// The flag is 0 when free and 1 while an update tick or the wait registration holds it. It
		/// is changed only through Interlocked.
		/// </summary>
		private int updatingProgress;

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
					if (waitHandle != null)
					{
						waitHandle.Unregister(null);
					}
				}
				catch { }
				try 
				{
					if (waitHandle != null)
					{
						try { waitObject.Close(); }
						catch { }

						try { waitObject.SafeWaitHandle.Dispose(); }
						catch { }
					}
				}
				catch { }
				try { services.Dispose(); }
				catch { }

				disposed = true;
			}
		}

		object IServiceProvider.GetService(Type serviceType)
		{
			if (services != null) return services.GetService(serviceType);
			return null;
		}

		public void BeginMonitorProgress(RecordContent record)
		{
			var key = record.GetKey();

			if (IsProgressMonitored(record))
			{
				return;
			}

			lock (accessLock)
			{
				if (!monitoredProgressList.ContainsKey(key))
				{
					monitoredProgressList.Add(key, record);
				}
			}

			InitializeUpdating();

			// Signalling the event makes the callback run at once, so a newly watched record gets
			// its first progress without waiting out the 500 ms interval.
			try
			{
				if (waitObject != null)
				{
					waitObject.Set();
				}
			}
			catch { }
		}

		public void EndMonitorProgress(RecordContent record)
		{
			var key = record.GetKey();

			if (!IsProgressMonitored(record))
			{
				return;
			}

			// Removal only stops future ticks from polling the record; the registered wait keeps
			// running even when the list becomes empty.
			lock (accessLock)
			{
				if (monitoredProgressList.ContainsKey(key))
				{
					monitoredProgressList.Remove(key);
				}
			}
		}

		public bool IsProgressMonitored(RecordContent record)
		{
			bool isMonitored = false;
			var key = record.GetKey();

			lock (accessLock)
			{
				isMonitored = monitoredProgressList.ContainsKey(key);
			}

			return isMonitored;
		}

		public RemoteRecordProgressManager(IServiceProvider parentProvider)
		{
			services = new ServiceContainer(parentProvider);

			accessLock = new object();
			updatingProgress = 0;
			monitoredProgressList = new Dictionary<string, RecordContent>();
		}

		~RemoteRecordProgressManager()
		{
			Dispose(false);
		}

		private bool AquireLock()
		{
			// Succeeds without blocking only for the caller that swaps 0 to 1; every other caller
			// gets false and skips its work.
			return (Interlocked.CompareExchange(ref updatingProgress, 1, 0) == 0);
		}

		private void ReleaseLock()
		{
			Interlocked.Exchange(ref updatingProgress, 0);
		}

		private void InitializeUpdating()
		{
			if (waitHandle != null)
			{
				return;
			}

			if (!AquireLock())
			{
				return;
			}

			try
			{
				if (waitHandle == null)
				{
					state = new object();
					waitObject = new AutoResetEvent(false);
					// executeOnlyOnce is false, so the callback repeats on every 500 ms timeout
					// and every signal until the wait is unregistered.
					waitHandle = ThreadPool.RegisterWaitForSingleObject(
						waitObject,
						WaitOrTimerCallback_UpdateProgress,
						state,
						UPDATE_FREQUENCY,
						false);
				}
			}
			finally
			{
				ReleaseLock();
			}
		}

		private object state;
		private RegisteredWaitHandle waitHandle;
		private AutoResetEvent waitObject;
		private void WaitOrTimerCallback_UpdateProgress(object state, bool timeout)
		{
			bool lockTaken = false;
			try
			{
				lockTaken = AquireLock();
				// A tick that finds the previous one still running is dropped rather than queued.
				if (!lockTaken)
				{
					return;
				}

				var downloadManager = this.GetService<IDownloadManager>();
				var itemProgressController = this.GetService<RecordItemProgressModelController>();
				IDictionary<string, RecordContent> progressSnapshot = null;

				// Take a snap shot of the record content
				lock(accessLock)
				{
					// Copying the list lets the remote calls below run without holding accessLock.
					// Adding or removing records during a tick therefore neither waits for the
					// tick nor disturbs its loop.
					progressSnapshot = monitoredProgressList.ToDictionary(p => p.Key, p => p.Value);
				}

				foreach (var progressItem in progressSnapshot)
				{
					var record = progressItem.Value;
					var item = itemProgressController.GetRecordItemProgress(record);

					if (item == null)
					{
						continue;
					}

					var process = downloadManager.GetItemProgress(record);

					if (process == null)
					{
						continue;
					}

					item.Message = process.Message;
					item.Progress = process.Progress;
					item.Status = process.Status;
				}
				
			}
			catch (Exception ex)
			{
				// One failing record ends the whole tick, and the remaining records wait for the
				// next tick.
				this.GetService<IWriter>().Write(ex, null, "{77AB974C-C536-456B-A733-710822FD5104}");
			}
			finally
			{
				if (lockTaken)
				{
					ReleaseLock();
				}
			}
		}
	}
}
