/*
 * Keeps one progress object per record key, so every caller asking about the same record shares
 * and updates the same instance. That includes the item builder and the background poller. The
 * dictionary is guarded by a single lock, and this class never removes entries.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;

namespace ElvaRia.Library.DownloadService.Client.Controllers
{
	internal class RecordItemProgressModelController : IDisposable, IServiceProvider
	{
		private bool disposed;
		private ServiceContainer services;
		private object accessLock;
		private Dictionary<string, RecordItemProgress> progressList;

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		protected virtual void Dispose(bool disposing)
		{
			if (!disposed)
			{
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

		public RecordItemProgressModelController(IServiceProvider parentProvider)
		{
			services = new ServiceContainer(parentProvider);

			accessLock = new object();
			progressList = new Dictionary<string, RecordItemProgress>();
		}

		~RecordItemProgressModelController()
		{
			Dispose(false);
		}

		public RecordItemProgress GetRecordItemProgress(RecordContent record)
		{
			var key = record.GetKey();
			var dictionary = progressList;
			RecordItemProgress result = null;

			lock (accessLock)
			{
				dictionary.TryGetValue(key, out result);
			}

			// The check is repeated under a second lock because another thread may add the key
			// between the two lock sections. The record from the first caller stays attached to
			// the entry.
			if (result == null)
			{
				lock (accessLock)
				{
					if (dictionary.ContainsKey(key))
					{
						result = dictionary[key];
					}
					else
					{
						result = new RecordItemProgress
						{
							Record = record,
						};

						dictionary.Add(key, result);
					}
				}
			}

			return result;
		}
	}
}
