using System;
using System.ComponentModel.Design;

namespace ElvaRia.Library.DownloadService.Ui.Logic
{
	/// <summary>
	/// Base of the view model controllers that UiServiceProvider registers: owns a ServiceContainer
	/// chained to the parent provider, disposed with the controller (errors ignored).
	/// </summary>
	public abstract class ServiceViewModelController : IDisposable, IServiceProvider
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

		protected ServiceViewModelController(IServiceProvider parentProvider)
		{
			services = new ServiceContainer(parentProvider);
		}

		~ServiceViewModelController()
		{
			Dispose(false);
		}
	}
}
