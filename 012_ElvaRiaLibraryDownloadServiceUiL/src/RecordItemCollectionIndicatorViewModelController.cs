using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using System.ComponentModel.Design;
using ElvaRia.Library.DownloadService.Client;

namespace ElvaRia.Library.DownloadService.Ui.Logic
{
	/// <summary>
	/// Builds the badge of a record collection: one indicator per collection type, whose Number
	/// follows the collection's item count.
	/// </summary>
	public sealed class RecordItemCollectionIndicatorViewModelController : IDisposable, IServiceProvider
	{
		private bool disposed = false;
		private ServiceContainer services = null;
		private object accessLock;
		private Dictionary<RecordItemCollectionTypes, RecordItemCollectionIndicatorViewModel> viewModels;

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

		public RecordItemCollectionIndicatorViewModelController(IServiceProvider parentProvider)
		{
			services = new ServiceContainer(parentProvider);
			accessLock = new object();
			viewModels = new Dictionary<RecordItemCollectionTypes, RecordItemCollectionIndicatorViewModel>();
		}

		~RecordItemCollectionIndicatorViewModelController()
		{
			Dispose(false);
		}

		/// <summary>
		/// The first call for a collection type builds its indicator over the collection; later
		/// calls for that type return the same instance.
		/// </summary>
		public RecordItemCollectionIndicatorViewModel GetViewModel(RecordItemCollection collection, RecordItemCollectionTypes collectionType)
		{
			RecordItemCollectionIndicatorViewModel viewModel;
			lock (accessLock)
			{
				if (!viewModels.TryGetValue(collectionType, out viewModel))
				{
					viewModel = new RecordItemCollectionIndicatorViewModel()
					{
						RecordItemCollection = collection,
						Option = RecordItemCollectionIndicatorOptions.MediaStore,
						ShowNumber = true,
						Number = collection.Items.Count
					};
					viewModels.Add(collectionType, viewModel);

					RecordItemCollectionIndicatorViewModel model = viewModel;
					collection.Items.CollectionChanged += (sender, e) =>
					{
						model.Number = collection.Items.Count;
					};
				}
			}

			return viewModel;
		}
	}
}
