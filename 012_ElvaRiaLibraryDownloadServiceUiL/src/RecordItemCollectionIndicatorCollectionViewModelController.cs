using System;
using System.ComponentModel.Design;

namespace ElvaRia.Library.DownloadService.Ui.Logic
{
	/// <summary>
	/// Controller of the list of collection badges, registered by UiServiceProvider.
	/// </summary>
	public sealed class RecordItemCollectionIndicatorCollectionViewModelController : IDisposable, IServiceProvider
	{
		private bool disposed = false;
		private ServiceContainer services = null;

		#region IDisposable Members

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		private void Dispose(bool disposing)
		{
			if (!this.disposed)
			{
				try
				{
					this.services.Dispose();
				}
				catch
				{
				}

				this.disposed = true;
			}
		}

		#endregion

		#region IServiceProvider Members

		object IServiceProvider.GetService(Type serviceType)
		{
			if (services != null)
			{
				return services.GetService(serviceType);
			}

			return null;
		}

		#endregion

		public RecordItemCollectionIndicatorCollectionViewModelController(IServiceProvider parentProvider)
		{
			services = new ServiceContainer(parentProvider);
		}

		~RecordItemCollectionIndicatorCollectionViewModelController()
		{
			Dispose(false);
		}
	}
}
