using System;
using System.Collections.Specialized;
using System.ComponentModel.Design;
using ElvaRia.Library.DownloadService.Client;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.DownloadService.Ui.Logic
{
	/// <summary>
	/// Builds the status line under the list: how many videos the client's collection offers.
	/// </summary>
	public sealed class RecordItemCollectionStatusViewModelController : IDisposable, IServiceProvider
	{
		private bool disposed = false;
		private ServiceContainer services = null;
		private object accessLock;
		private RecordItemCollection model;
		private ProgressMessageViewModel viewModel;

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

		public RecordItemCollectionStatusViewModelController(IServiceProvider parentProvider)
		{
			services = new ServiceContainer(parentProvider);
			accessLock = new object();
		}

		~RecordItemCollectionStatusViewModelController()
		{
			Dispose(false);
		}

		/// <summary>
		/// The first call builds the view model, whose message follows the number of items. Later
		/// calls return the same instance.
		/// </summary>
		public ProgressMessageViewModel GetViewModel()
		{
			lock (accessLock)
			{
				if (viewModel == null)
				{
					model = this.GetService<RecordItemCollectionModelController>().GetModel();
					viewModel = new ProgressMessageViewModel();
					UpdateMessage();

					model.Items.CollectionChanged += new NotifyCollectionChangedEventHandler(Items_CollectionChanged);
				}
			}

			return viewModel;
		}

		private void Items_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
		{
			UpdateMessage();
		}

		private void UpdateMessage()
		{
			int count = model.Items.Count;
			viewModel.Message = count == 1
				? "1 video available for download"
				: string.Format("{0} videos available for download", count);
		}
	}
}
