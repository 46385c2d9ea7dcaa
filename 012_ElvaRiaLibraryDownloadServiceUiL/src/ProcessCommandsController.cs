/*
 * Connects the five routed commands of ProcessCommands to handlers that act on the
 * RecordItemViewModel passed as the command parameter. BindCommands builds each CommandBinding
 * once and adds those same instances to every element it is given, so all bound elements share one
 * set of handlers. The handlers resolve IRecordManager, IDownloadManager and
 * IRecordProgressManager through this controller's ServiceContainer, which passes any lookup it
 * cannot answer to the parent provider given to the constructor. Each Executed handler walks from
 * the view model to its RecordItem and then to its RecordContent, and stops silently if any link
 * is null. It then asks the user to confirm, calls the download services and updates the view
 * model. Every CanExecute handler reports true.
 */
using System;
using System.ComponentModel.Design;
using System.Diagnostics;
using System.ServiceModel;
using System.Windows;
using System.Windows.Input;
using ElvaRia.ErrorDialogs;
using ElvaRia.Library.DownloadService.Client;
using ServiceProviderExtension = ElvaRia.Upload.Components.IServiceProviderExtension;

namespace ElvaRia.Library.DownloadService.Ui.Logic
{
	/// <summary>
	/// This class is defined for controlling process (such as Download operation) 
	/// respond to user interaction.
	/// </summary>
	internal class ProcessCommandsController : IDisposable, IServiceProvider
	{
		private bool disposed = false;
		/// <summary>
		/// Created in the constructor and released by Dispose. Nothing is registered in it here, so
		/// every lookup made by the handlers is answered by the parent provider.
		/// </summary>
		private ServiceContainer services = null;

		/// <summary>
		/// These bindings stay null until the first BindCommands call and are then reused, so
		/// handlers are attached to each binding only once.
		/// </summary>
		private CommandBinding downloadRecordBinding = null;
		private CommandBinding ignoreRecordBinding = null;
		private CommandBinding _moreDetailsBinding;

		private CommandBinding _previewVideoBinding;

		private CommandBinding _cancelDownloadBinding;

		#region IDisposable Members

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Only the service container is released, and any exception from its Dispose is swallowed.
		/// The disposed flag turns later calls, including the finalizer's, into no-ops.
		/// </summary>
		protected virtual void Dispose(bool disposing)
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

		/// <summary>
		/// Gets the service object of the specified type.
		/// </summary>
		/// <param name="serviceType">An object that specifies the type of service object to get.</param>
		/// <returns></returns>
		object IServiceProvider.GetService(Type serviceType)
		{
			// Delegates to the container, which falls back to its parent provider for types it
			// does not hold itself.
			if (services != null)
			{
				return services.GetService(serviceType);
			}

			return null;
		}

		#endregion

		#region BindCommands

		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="parentProvider">Parent ServiceProvider instance.</param>
		public ProcessCommandsController(IServiceProvider parentProvider)
		{
			// The parent provider becomes the container's fallback, so services registered higher
			// up resolve through this controller.
			services = new ServiceContainer(parentProvider);
		}

		~ProcessCommandsController()
		{
			Dispose(false);
		}

		/// <summary>
		/// Binds a specified UI control to most of the Download Commands.
		/// </summary>
		public void BindCommands(UIElement ui)
		{
			// The binding and its handler subscriptions are created only on the first call. Later
			// calls only add the existing binding to another element.
			if (downloadRecordBinding == null)
			{
				downloadRecordBinding = new CommandBinding(ProcessCommands.DownloadRecord);
				downloadRecordBinding.CanExecute +=
					new CanExecuteRoutedEventHandler(downloadRecordBinding_CanExecute);
				downloadRecordBinding.Executed +=
					new ExecutedRoutedEventHandler(downloadRecordBinding_Executed);
			}
			// Routed commands bubble up from the element that raised them, so any control inside
			// this element can invoke DownloadRecord and reach these handlers.
			ui.CommandBindings.Add(downloadRecordBinding);

			if (ignoreRecordBinding == null)
			{
				ignoreRecordBinding = new CommandBinding(ProcessCommands.IgnoreRecord);
				ignoreRecordBinding.CanExecute += new CanExecuteRoutedEventHandler(ignoreRecordBinding_CanExecute);
				ignoreRecordBinding.Executed += new ExecutedRoutedEventHandler(ignoreRecordBinding_Executed);
			}
			ui.CommandBindings.Add(ignoreRecordBinding);

			if (_moreDetailsBinding == null)
			{
				_moreDetailsBinding = new CommandBinding(ProcessCommands.MoreDetails);
				this._moreDetailsBinding.CanExecute += new CanExecuteRoutedEventHandler(this.moreDetailsBinding_CanExecute);
				this._moreDetailsBinding.Executed += new ExecutedRoutedEventHandler(this.moreDetailsBinding_Executed);
			}
			ui.CommandBindings.Add(_moreDetailsBinding);

			if (_previewVideoBinding == null)
			{
				_previewVideoBinding = new CommandBinding(ProcessCommands.PreviewVideo);
				this._previewVideoBinding.CanExecute += new CanExecuteRoutedEventHandler(this.previewVideoBinding_CanExecute);
				this._previewVideoBinding.Executed += new ExecutedRoutedEventHandler(this.previewVideoBinding_Executed);
			}
			ui.CommandBindings.Add(_previewVideoBinding);

			if (_cancelDownloadBinding == null)
			{
				_cancelDownloadBinding = new CommandBinding(ProcessCommands.CancelDownload);
				this._cancelDownloadBinding.CanExecute += new CanExecuteRoutedEventHandler(this.cancelDownloadBinding_CanExecute);
				this._cancelDownloadBinding.Executed += new ExecutedRoutedEventHandler(this.cancelDownloadBinding_Executed);
			}
			ui.CommandBindings.Add(_cancelDownloadBinding);
		}

		private void moreDetailsBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
			// More Details is always enabled; the Executed handler filters out parameters that are
			// not usable.
			e.CanExecute = true;
		}

		private void moreDetailsBinding_Executed(object sender, ExecutedRoutedEventArgs e)
		{
			// The command parameter must be a RecordItemViewModel; any other type or null ends the
			// command with no feedback.
			RecordItemViewModel model = e.Parameter as RecordItemViewModel;
			if (model == null)
			{
				return;
			}

			// Shows the item's ExtraMessage in a modal error dialog that uses the download-aborted
			// code, title and knowledge base link.
			ErrorDialogForm dialog = new ErrorDialogForm(ErrorConfigs.DownloadAbortedErrorConfig.Code
				, ErrorConfigs.DownloadAbortedErrorConfig.Title
				, model.ExtraMessage
				, ErrorDialogFormTypes.Normal
				, ErrorConfigs.DownloadAbortedErrorConfig.KnowledgeBaseURL
				, "ElvaRia Publisher");
			dialog.ShowDialog();
		}

		/// <summary>
		/// Click Event for Download 1 Video Button
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void downloadRecordBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
			e.CanExecute = true;
		}

		private void downloadRecordBinding_Executed(object sender, ExecutedRoutedEventArgs e)
		{
			// strMsg stays null unless the status reports a known location. A null message skips
			// the re-download prompt and queues the item straight away.
			string strMsg = null;
			RecordStatus rs = null;
			try
			{
				// Check to see whether the video has been downloaded.
				RecordItemViewModel model = e.Parameter as RecordItemViewModel;
				if (model == null)
				{
					return;
				}

				RecordItem item = model.RecordItem;
				if (item == null)
				{
					return;
				}

				RecordContent rc = item.RecordContent;
				if (rc == null)
				{
					return;
				}

				// Call recordManager.GetRecordStatus() to check the download status
				IRecordManager recordManager = ServiceProviderExtension.GetService<IRecordManager>(this);
				if (recordManager != null)
				{
					// If no record manager resolves, rs stays null and no duplicate check is made.
					rs = recordManager.GetRecordStatus(rc);
				}
				
				if (rs != null)
				{
					// Location is tested as bit flags. If both bits are set, the message names
					// both the working folder and the library category path; if only Library is
					// set, the third branch names just the category path.
					if ((rs.Location & RecordLocation.WorkingFolder) > 0
						&& (rs.Location & RecordLocation.Library) > 0)
					{
						// Yes, it exists in both places!
						strMsg = string.Format("The video has been downloaded and exists in{0}Working Folder: {1}{2}ElvaRia Library Folder: {3}{4}{5}Do you still want to re-download this video?",
							Environment.NewLine,
							rs.WorkingFolderName,
							Environment.NewLine,
							rs.CategoryPath,
							Environment.NewLine,
							Environment.NewLine);
					}
					else if ((rs.Location & RecordLocation.WorkingFolder) > 0)
					{
						// Yes, it exists in Working Location
						strMsg = string.Format("The video has been downloaded and exists in{0}Working Folder: {1}{2}{3}Do you still want to re-download this video?",
							Environment.NewLine,
							rs.WorkingFolderName,
							Environment.NewLine,
							Environment.NewLine);
					}
					else if ((rs.Location & RecordLocation.Library) > 0)
					{
						// Yes, it exists in Library Location
						strMsg = string.Format("The video has been downloaded and exists in{0}ElvaRia Library Folder: {1}{2}{3}Do you still want to re-download this video?",
							Environment.NewLine,
							rs.CategoryPath,
							Environment.NewLine,
							Environment.NewLine);
					}
				}

				// No is the default button. Choosing No tells the record manager through
				// AcknowledgeDownloadStatus that the download was declined, and nothing is queued.
				// Choosing Yes, or having no message, falls through to queueing.
				if (!String.IsNullOrEmpty(strMsg)
					&& MessageBox.Show(strMsg, "ElvaRia Publisher", MessageBoxButton.YesNo, MessageBoxImage.Question, MessageBoxResult.No) == MessageBoxResult.No)
				{
					// Acknowledge Library service of do no downloading
					recordManager.AcknowledgeDownloadStatus(rc);
					return;
				}

				// Call downloadManager.QueueItem()
				// Updated record status of the selected content
				IDownloadManager downloadManager = ServiceProviderExtension.GetService<IDownloadManager>(this);
				// The item is queued before the view model changes. If queueing throws, the UI
				// keeps its previous state.
				downloadManager.QueueItem(rc);

				// Updated view model of the selected content
				model.ViewModelOption = RecordItemViewModelOptions.Progress;
				// While queued, only Cancel stays enabled, so Add and Ignore cannot be triggered
				// again for the same item.
				model.CancelDownloadEnabled = true;
				model.AddEnabled = false;
				model.IgnoreEnabled = false;
				// The local status is set to QueuedForDownload before monitoring starts, so the
				// item shows as queued until the first progress update arrives.
				item.RecordProcessProgress.Status = ProcessStatus.QueuedForDownload;

				IRecordProgressManager progressManager = ServiceProviderExtension
					.GetService<IRecordProgressManager>(this);
				// Starts progress monitoring for this content once it has been queued.
				progressManager.BeginMonitorProgress(rc);
			}
			catch (EndpointNotFoundException)
			{
				// Only EndpointNotFoundException is caught and reported to the user; any other
				// exception leaves the handler.
				System.Windows.MessageBox.Show(
					"Could not connect to ElvaRia Library Server Service. Please ensure network connectivity is available and then try again.",
					"Fail to Download Content",
					MessageBoxButton.OK,
					MessageBoxImage.Hand);
			}
		}

		/// <summary>
		/// Click Event for Ignore Video Button
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private void ignoreRecordBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
			e.CanExecute = true;
		}

		private void ignoreRecordBinding_Executed(object sender, ExecutedRoutedEventArgs e)
		{
			RecordItemViewModel model = e.Parameter as RecordItemViewModel;
			if (model == null)
			{
				return;
			}

			RecordItem ri = model.RecordItem;
			if (ri == null)
			{
				return;
			}

			RecordContent rc = ri.RecordContent;
			if (rc == null)
			{
				return;
			}

			// No is the default button; only an explicit Yes removes the record.
			if (MessageBox.Show(
				"Do you want to ignore this video from the download list?",
				"ElvaRia Publisher",
				MessageBoxButton.YesNo,
				MessageBoxImage.Question,
				MessageBoxResult.No) == MessageBoxResult.Yes)
			{
				try
				{
					// Remove it and mark it as exclude
					rc.Status = "Content is excluded by user";

					// The exclusion text is written to rc.Status before DeleteRecord is called, so
					// the record manager receives content that already carries that status.
					IRecordManager recordManager = ServiceProviderExtension
						.GetService<IRecordManager>(this);
					recordManager.DeleteRecord(rc);
				}
				catch (EndpointNotFoundException)
				{
					// A failure to reach the service is shown to the user, and the content keeps
					// the status text set above.
					System.Windows.MessageBox.Show(
						"Could not connect to ElvaRia Publisher Service. Please ensure network connectivity is available and then try again.",
						"Fail to Remove Content",
						MessageBoxButton.OK,
						MessageBoxImage.Hand);
				}
			}
		}


		private void previewVideoBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
			e.CanExecute = true;
		}

		private void previewVideoBinding_Executed(object sender, ExecutedRoutedEventArgs e)
		{
			RecordItemViewModel model = e.Parameter as RecordItemViewModel;
			if (model == null)
			{
				return;
			}

			RecordItem ri = model.RecordItem;
			if (ri == null)
			{
				return;
			}

			RecordContent rc = ri.RecordContent;
			if (rc == null)
			{
				return;
			}

			// A non-null OnlineVideoUri is handed to Process.Start as a string, which opens it
			// with the system's default handler. Without a URI, the user gets a warning instead.
			if (rc.OnlineVideoUri != null)
			{
				Process.Start(rc.OnlineVideoUri.ToString());
			}
			else
			{
				System.Windows.MessageBox.Show(
						"You are not able to preview this video as the video link is invalid.",
						"Invalid Video Link",
						MessageBoxButton.OK,
						MessageBoxImage.Exclamation);
			}
		}

		private void cancelDownloadBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
			e.CanExecute = true;
		}

		private void cancelDownloadBinding_Executed(object sender, ExecutedRoutedEventArgs e)
		{
			RecordItemViewModel model = e.Parameter as RecordItemViewModel;
			if (model == null)
			{
				return;
			}

			RecordItem ri = model.RecordItem;
			if (ri == null)
			{
				return;
			}

			RecordContent rc = ri.RecordContent;
			if (rc == null)
			{
				return;
			}

			// No is the default button; only Yes attempts the cancel.
			if (MessageBox.Show(
				"Do you want to cancel the current operation?",
				"ElvaRia Publisher",
				MessageBoxButton.YesNo,
				MessageBoxImage.Question,
				MessageBoxResult.No) == MessageBoxResult.Yes)
			{
				try
				{
					IDownloadManager downloadManager = ServiceProviderExtension
							.GetService<IDownloadManager>(this);

					// CancelItem returns whether the cancel took effect. On true, monitoring is
					// restarted for the content and the item switches to the Detail view.
					if (downloadManager.CancelItem(rc))
					{
						IRecordProgressManager progressManager = ServiceProviderExtension
							.GetService<IRecordProgressManager>(this);
						progressManager.BeginMonitorProgress(rc);

						// Change viewModel option accordingly
						model.ViewModelOption = RecordItemViewModelOptions.Detail;
					}
					else
					{
						// On false, the view model is flagged so the UI can show that the cancel
						// did not happen, and the user is told to retry.
						model.CancelDownloadNotPerformed = true;
						System.Windows.MessageBox.Show(
							"Failed to perform this operation. Please try again later."
							, "ElvaRia Publisher"
							, MessageBoxButton.OK);
					}
				}
				catch (EndpointNotFoundException)
				{
					// A failure to reach the service is shown to the user and leaves the view
					// model unchanged.
					System.Windows.MessageBox.Show(
						"Could not connect to ElvaRia Library Server Service. Please ensure network connectivity is available and then try again.",
						"Fail to Cancel Operation",
						MessageBoxButton.OK,
						MessageBoxImage.Hand);
				}
			}
		}

		#endregion
	}
}
