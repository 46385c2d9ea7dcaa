using System;
using System.Collections.Specialized;
using ElvaRia.Library.DownloadService.Client;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.DownloadService.Ui.Logic
{
	/// <summary>
	/// Builds the status line under the list: how many videos the client's collection offers.
	/// </summary>
	public sealed class RecordItemCollectionStatusViewModelController : ServiceViewModelController
	{
		private object accessLock;
		private RecordItemCollection model;
		private ProgressMessageViewModel viewModel;

		public RecordItemCollectionStatusViewModelController(IServiceProvider parentProvider)
			: base(parentProvider)
		{
			accessLock = new object();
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
