using System;
using System.Collections.Generic;
using System.Collections.Specialized;
using ElvaRia.Library.DownloadService.Client;

namespace ElvaRia.Library.DownloadService.Ui.Logic
{
	/// <summary>
	/// Builds the badge of a record collection: one indicator per collection type, whose Number
	/// follows the collection's item count.
	/// </summary>
	public sealed class RecordItemCollectionIndicatorViewModelController : ServiceViewModelController
	{
		private object accessLock;
		private Dictionary<RecordItemCollectionTypes, RecordItemCollectionIndicatorViewModel> viewModels;

		public RecordItemCollectionIndicatorViewModelController(IServiceProvider parentProvider)
			: base(parentProvider)
		{
			accessLock = new object();
			viewModels = new Dictionary<RecordItemCollectionTypes, RecordItemCollectionIndicatorViewModel>();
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
