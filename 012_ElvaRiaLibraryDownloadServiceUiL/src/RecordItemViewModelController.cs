using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.IO;
using System.Linq;
using System.Windows.Media.Imaging;
using ElvaRia.Library.DownloadService.Client;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.DownloadService.Ui.Logic
{
	/// <summary>
	/// Keeps one RecordItemViewModel per record key for the life of the controller, filled from the
	/// client's RecordItem and kept in step with its download progress.
	/// </summary>
	public sealed class RecordItemViewModelController : ServiceViewModelController
	{
		private object accessLock;
		private Dictionary<string, RecordItemViewModel> viewModels;

		public RecordItemViewModelController(IServiceProvider parentProvider)
			: base(parentProvider)
		{
			accessLock = new object();
			viewModels = new Dictionary<string, RecordItemViewModel>();
		}

		/// <summary>
		/// Returns the view model of the item's record key, creating it on the first call, and
		/// refreshes it from the item. The view model follows the item's progress from then on.
		/// </summary>
		public RecordItemViewModel GetViewModel(RecordItem item)
		{
			RecordItemViewModel viewModel;
			lock (accessLock)
			{
				string key = item.RecordContent.GetKey();
				if (!viewModels.TryGetValue(key, out viewModel))
				{
					viewModel = new RecordItemViewModel();
					viewModels.Add(key, viewModel);
					RecordItemViewModel model = viewModel;
					item.RecordProcessProgress.PropertyChanged += (sender, e) => UpdateProgress(model, (RecordItemProgress)sender);
				}
			}

			viewModel.RecordItem = item;
			viewModel.Title = item.Title;
			viewModel.SeriesName = item.SeriesName;
			viewModel.Description = item.Description;
			viewModel.ProductName = item.ProductName;
			viewModel.Requester = item.Requester == null ? null : item.Requester.DisplayName;
			viewModel.RequesterMessage = item.RequesterMessage;
			viewModel.TotalRequestText = item.TotalRequest == 1 ? "1 request" : string.Format("{0} requests", item.TotalRequest);
			UpdateProgress(viewModel, item.RecordProcessProgress);

			return viewModel;
		}

		/// <summary>
		/// Called for a record that is downloading without its progress being monitored (started
		/// elsewhere): its view switches to progress and its progress is monitored from now on.
		/// </summary>
		public void UpdateViewModel(RecordContent record, bool showDownloadProgress)
		{
			RecordItemViewModel viewModel;
			lock (accessLock)
			{
				viewModels.TryGetValue(record.GetKey(), out viewModel);
			}

			if (viewModel == null)
			{
				RecordItemCollectionModelController modelController = this.GetService<RecordItemCollectionModelController>();
				RecordItem item;
				lock (modelController.GetAccessLock())
				{
					item = modelController.GetModel().Items.FirstOrDefault(i => i.RecordContent.GetKey() == record.GetKey());
				}
				if (item == null)
				{
					return;
				}
				viewModel = GetViewModel(item);
			}

			if (showDownloadProgress)
			{
				viewModel.ViewModelOption = RecordItemViewModelOptions.Progress;
				viewModel.CancelDownloadEnabled = true;
				viewModel.AddEnabled = false;
				viewModel.IgnoreEnabled = false;

				this.GetService<IRecordProgressManager>().BeginMonitorProgress(record);
			}
		}

		/// <summary>
		/// Fetches, through the download service, the cover of every view model that has none yet.
		/// A cover that fails is written to IWriter and tried again on the next reload.
		/// </summary>
		public void ReloadCoverImages()
		{
			RecordItemViewModel[] missing;
			lock (accessLock)
			{
				missing = viewModels.Values.Where(v => v.CoverImage == null && v.RecordItem != null && v.RecordItem.CoverImageUri != null).ToArray();
			}

			IDownloadManager downloadManager = this.GetService<IDownloadManager>();
			foreach (RecordItemViewModel viewModel in missing)
			{
				try
				{
					using (Stream stream = downloadManager.GetRemoteResource(viewModel.RecordItem.CoverImageUri))
					{
						if (stream == null)
						{
							continue;
						}

						MemoryStream buffer = new MemoryStream();
						stream.CopyTo(buffer);
						buffer.Position = 0;

						BitmapImage image = new BitmapImage();
						image.BeginInit();
						image.CacheOption = BitmapCacheOption.OnLoad;
						image.StreamSource = buffer;
						image.EndInit();
						// Frozen, so the view can use the image made on this pool thread.
						image.Freeze();
						viewModel.CoverImage = image;
					}
				}
				catch (Exception ex)
				{
					this.GetService<IWriter>().Write(ex, "Fail to load the cover image.", null);
				}
			}
		}

		/// <summary>
		/// Progress and message follow the service; an error or abort keeps its message for "More
		/// Details", a cancel returns the item to its detail view, and a finished item can no longer
		/// be cancelled.
		/// </summary>
		private static void UpdateProgress(RecordItemViewModel viewModel, RecordItemProgress progress)
		{
			viewModel.Progress = (int)progress.Progress;
			viewModel.Message = progress.Message;

			ProcessStatus status = progress.Status;
			if ((status & (ProcessStatus.Error | ProcessStatus.Aborted)) > 0)
			{
				viewModel.ExtraMessage = progress.Message;
				viewModel.CancelDownloadEnabled = false;
				viewModel.AddEnabled = true;
				viewModel.IgnoreEnabled = true;
			}
			else if ((status & ProcessStatus.Cancelled) > 0)
			{
				viewModel.ViewModelOption = RecordItemViewModelOptions.Detail;
				viewModel.CancelDownloadEnabled = false;
				viewModel.AddEnabled = true;
				viewModel.IgnoreEnabled = true;
			}
			else if ((status & ProcessStatus.Completed) > 0)
			{
				viewModel.CancelDownloadEnabled = false;
			}
		}
	}
}
