/*
 * Implements the download manager interface by forwarding each operation to the remote download
 * service. Every call creates a fresh proxy for the current host address and disposes it when the
 * call returns, so no proxy is held between calls. Failures are handled per operation. Queueing
 * and cancelling rethrow an unreachable endpoint and log everything else. Resource fetches log and
 * return null. Progress queries let every exception reach the caller.
 */
using System;
using System.IO;
using System.ComponentModel.Design;
using System.Linq;
using System.ServiceModel;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.DownloadService.Client.Controllers
{
	internal class RemoteGeneralDownloadManager
		: IDisposable, IServiceProvider, IDownloadManager
	{
		private bool disposed;
		private ServiceContainer services;
		private Func<GeneralDownloadServiceClientProxy> clientCreator;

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

		void IDownloadManager.QueueItem(RecordContent record)
		{
			QueueItemInRemote(record);
		}

		ProcessProgress IDownloadManager.GetItemProgress(RecordContent record)
		{
			return GetItemProgressInRemote(record);
		}

		Stream IDownloadManager.GetRemoteResource(Uri resourceUri)
		{
			return GetRemoteResourceInRemote(resourceUri);
		}

		bool IDownloadManager.CancelItem(RecordContent record)
		{
			return CancelItemInRemote(record);
		}

		public Uri HostUri { get; set; }

		public RemoteGeneralDownloadManager(IServiceProvider parentProvider)
		{
			services = new ServiceContainer(parentProvider);

			// HostUri is read each time a proxy is made, so a value set after construction is the
			// one used.
			clientCreator = () =>
			{
				return new GeneralDownloadServiceClientProxy(this, HostUri);
			};
		}

		~RemoteGeneralDownloadManager()
		{
			Dispose(false);
		}

		private void QueueItemInRemote(RecordContent record)
		{
			try
			{
				using (var proxyClient = this.clientCreator())
				{
					proxyClient.DownloadRecord(record);
				}
			}
			catch (EndpointNotFoundException ex)
			{
				throw ex;
			}
			catch (Exception ex)
			{
				this.GetService<IWriter>().Write(
					ex,
					"An error occurred while starting a new content download session.",
					"{4EB4EED0-9DC5-4345-8E1B-72A8BBA9C9EE}");
			}
		}

		private ProcessProgress GetItemProgressInRemote(RecordContent record)
		{
			using (var proxyClient = this.clientCreator())
			{
				return proxyClient.GetRecordProgress(record);
			}
		}

		private Stream GetRemoteResourceInRemote(Uri resourceUri)
		{
			try
			{
				using (var proxyClient = this.clientCreator())
				{
					return proxyClient.GetRemoteResource(resourceUri);
				}
			}
			catch (Exception ex)
			{
				this.GetService<IWriter>().Write(
					ex,
					"An error occurred while fetching the resource from ElvaRia Publisher Service.",
					"{5E8F0A47-C6B6-40E5-A4CD-E97CFD0A5D2E}");
			}

			return null;
		}

		private bool CancelItemInRemote(RecordContent record)
		{
			// The result stays false when a non-endpoint failure is logged, so callers see the
			// cancel as not done.
			bool result = false;

			try
			{
				using (var proxyClient = this.clientCreator())
				{
					result = proxyClient.CancelRecordDownload(record);
				}
			}
			catch (EndpointNotFoundException ex)
			{
				throw ex;
			}
			catch (Exception ex)
			{
				this.GetService<IWriter>().Write(
					ex,
					"An error occurred while cancelling a download operation.",
					"{F0BDD8A2-AA82-4AED-82D9-D0202EE56351}");
			}

			return result;
		}
	}
}
