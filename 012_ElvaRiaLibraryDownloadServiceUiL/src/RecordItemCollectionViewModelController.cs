using System;
using System.Collections.Specialized;
using System.Linq;
using ElvaRia.Library.DownloadService.Client;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.DownloadService.Ui.Logic
{
	/// <summary>
	/// Builds the list view model over the client's record collection: one RecordItemViewModel per
	/// RecordItem, in the collection's order.
	/// </summary>
	public sealed class RecordItemCollectionViewModelController : ServiceViewModelController
	{
		private object accessLock;
		private RecordItemCollectionViewModel viewModel;

		public RecordItemCollectionViewModelController(IServiceProvider parentProvider)
			: base(parentProvider)
		{
			accessLock = new object();
		}

		/// <summary>
		/// The first call fills the view model and follows the collection from then on; the list is
		/// changed through Dispatch, on the UI thread that binds it. Later calls return the same
		/// instance.
		/// </summary>
		public RecordItemCollectionViewModel GetViewModel()
		{
			lock (accessLock)
			{
				if (viewModel == null)
				{
					RecordItemCollectionModelController modelController = this.GetService<RecordItemCollectionModelController>();
					RecordItemCollection model = modelController.GetModel();

					viewModel = new RecordItemCollectionViewModel()
					{
						RecordItemCollection = model
					};
					Synchronize();

					model.Items.CollectionChanged += new NotifyCollectionChangedEventHandler(Items_CollectionChanged);
				}
			}

			return viewModel;
		}

		private void Items_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
		{
			Action callback = () =>
			{
				Synchronize();
			};

			callback.Dispatch();
		}

		/// <summary>
		/// Makes the view model's items the view models of the collection's current items.
		/// </summary>
		private void Synchronize()
		{
			RecordItemCollectionModelController modelController = this.GetService<RecordItemCollectionModelController>();
			RecordItemViewModelController itemController = this.GetService<RecordItemViewModelController>();

			RecordItem[] items;
			lock (modelController.GetAccessLock())
			{
				items = viewModel.RecordItemCollection.Items.ToArray();
			}

			RecordItemViewModel[] current = items.Select(i => itemController.GetViewModel(i)).ToArray();
			foreach (RecordItemViewModel old in viewModel.Items.Except(current).ToArray())
			{
				viewModel.Items.Remove(old);
			}
			foreach (RecordItemViewModel added in current.Except(viewModel.Items).ToArray())
			{
				viewModel.Items.Add(added);
			}
		}
	}
}
