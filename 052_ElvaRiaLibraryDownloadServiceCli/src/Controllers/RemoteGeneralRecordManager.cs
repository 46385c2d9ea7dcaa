/*
 * Implements the record manager interface over the remote download service, opening a new proxy
 * for the current HostUri for each operation and disposing it afterwards. Detail, new-record,
 * queue, status and acknowledge calls pass any exception straight to the caller. Record updates
 * log failures and return normally, and deletion rethrows every failure.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.ServiceModel;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.DownloadService.Client.Controllers
{
	internal class RemoteGeneralRecordManager
		: IDisposable, IServiceProvider, IRecordManager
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

		RecordContent IRecordManager.GetRecordDetails(RecordContent record)
		{
			return GetRecordDetailsFromProxy(record);
		}

		IEnumerable<RecordContent> IRecordManager.GetNewRecords()
		{
			return GetNewRecordsFromProxy();
		}

		void IRecordManager.UpdateRecord(string assetId, ProductTypes productType)
		{
			UpdateRecordFromProxy(assetId, productType);
		}

		/// <summary>
		/// The interface's notification queue operation maps to the service's transaction queue
		/// update, and its boolean answer is returned unchanged.
		/// </summary>
		bool IRecordManager.UpdateNotificationQueue()
		{
			return UpdateTransactionQueueFromProxy();
		}

		bool IRecordManager.DeleteRecord(RecordContent record)
		{
			return DeleteRecordFromProxy(record);
		}

		RecordStatus IRecordManager.GetRecordStatus(RecordContent record)
		{
			return GetRecordStatusFromProxy(record);
		}

		void IRecordManager.AcknowledgeDownloadStatus(RecordContent record)
		{
			AcknowledgeDownloadStatusFromProxy(record);
		}

		public Uri HostUri { get; set; }

		public RemoteGeneralRecordManager(IServiceProvider parentProvider)
		{
			services = new ServiceContainer(parentProvider);

			// HostUri is read when each proxy is made rather than captured at construction, so
			// changing it redirects later calls.
			clientCreator = () =>
			{
				return new GeneralDownloadServiceClientProxy(this, HostUri);
			};
		}

		~RemoteGeneralRecordManager()
		{
			Dispose(false);
		}

		private RecordContent GetRecordDetailsFromProxy(RecordContent record)
		{
			using (var proxyClient = this.clientCreator())
			{
				return proxyClient.GetRecordDetails(record);
			}
		}

		private IEnumerable<RecordContent> GetNewRecordsFromProxy()
		{
			using (var proxyClient = this.clientCreator())
			{
				return proxyClient.GetNewRecords();
			}
		}

		private void UpdateRecordFromProxy(string assetId, ProductTypes productType)
		{
			// A failed update is written to the log and the method returns normally, so callers
			// cannot tell it apart from success.
			try
			{
				using (var proxyClient = this.clientCreator())
				{
					proxyClient.UpdateRecord(assetId, productType);
				}
			}
			catch (Exception ex)
			{
				this.GetService<IWriter>().Write(
					ex,
					"Fail to update the asset status with ElvaRia Library Server Service.",
					"{2AE45057-E467-4410-8C27-B83CAF6A413D}");
			}
		}

		private bool UpdateTransactionQueueFromProxy()
		{
			using (var proxyClient = this.clientCreator())
			{
				return proxyClient.UpdateTransactionQueue();
			}
		}

		private bool DeleteRecordFromProxy(RecordContent record)
		{
			bool result = false;

			// Every failure goes to the caller, endpoint or otherwise, so a returned false always
			// comes from the service's own answer.
			try
			{
				using (var proxyClient = clientCreator())
				{
					result = proxyClient.DeleteRecord(record);
				}
			}
			catch (Exception ex)
			{
				throw ex;
			}

			return result;
		}

		private RecordStatus GetRecordStatusFromProxy(RecordContent record)
		{
			using (var proxyClient = this.clientCreator())
			{
				return proxyClient.GetRecordStatus(record);
			}
		}

		private void AcknowledgeDownloadStatusFromProxy(RecordContent record)
		{
			using (var proxyClient = this.clientCreator())
			{
				proxyClient.AcknowledgeRecordDownloadStatus(record);
			}
		}
	}
}
