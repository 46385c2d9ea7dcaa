/*
 * Holds the static ServiceContainer used by the UI logic. InitializeService must run first: it
 * builds the container through ClientServiceProvider, subscribes to three static events of
 * RecordItemCollectionModelController, and registers eight controllers. Each controller is created
 * with the container as its parent so it can find the others and the client services. The bind
 * methods and event handlers later fetch controllers back out of the container. Status changes go
 * to RecordItemViewModelController, and communication errors and restorations change the icons and
 * error fields of the notification bar view model. UI actions are re-raised as this class's static
 * UiActionPerformed event.
 */
using System;
using System.ComponentModel.Design;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using System.Windows;

using ElvaRia.ErrorDialogs;
using ElvaRia.Library.DownloadService.Client;
using ServiceProviderExtension = ElvaRia.Upload.Components.IServiceProviderExtension;

namespace ElvaRia.Library.DownloadService.Ui.Logic
{
	/// <summary>
	/// This class acts as a host for ServiceProvider services within a Ui Logic context.
	/// </summary>
	public static class UiServiceProvider
	{
		#region Fields

		private static ServiceContainer services = null;
		/// <summary>
		/// Set from 0 to 1 with Interlocked so the forwarding handler is attached to the
		/// UiActionCommandsController only once.
		/// </summary>
		private static int uiCommandBound = 0;
		/// <summary>
		/// Volatile because the background reload task clears it while UI calls read it.
		/// </summary>
		private static volatile bool inProcess = false;

		#endregion

		#region Events
		public static event EventHandler<UiActionEventArgs> UiActionPerformed;

		#endregion

		#region Properties

		/// <summary>
		/// Gets or sets the ServiceContainer instance which this static class uses as the Service host.
		/// </summary>
		public static ServiceContainer Services
		{
			get { return services; }
			set
			{
				// Assigning a container only replaces the reference; it does not register any
				// controllers in it.
				if (services != value)
				{
					services = value;
				}
			}
		}

		#endregion

		static UiServiceProvider()
		{
		}

		#region Methods

		/// <summary>
		/// Creates the services and registers the UI controllers.
		/// </summary>
		/// <param name="parentProvider">Parent ServiceProvider instance.</param>
		public static void InitializeService(IServiceProvider parentProvider)
		{
			// Replaces any existing container. Each call also subscribes the three static handlers
			// again.
			services = ClientServiceProvider.CreateServices(parentProvider);

			RecordItemCollectionModelController.RecordItemStatusChanged +=
				new EventHandler(RemoteRecordProgressManager_RecordItemStatusChanged);

			RecordItemCollectionModelController.CommunicationErrorOccurred +=
				new CommunicationEventHandler(RecordItemCollectionModelController_CommunicationErrorOccurred);

			RecordItemCollectionModelController.CommunicationRestored +=
				new EventHandler(RecordItemCollectionModelController_CommunicationRestored);

			RecordItemViewModelController itemViewModelController
				= new RecordItemViewModelController(services);

			services.AddService(typeof(RecordItemViewModelController), itemViewModelController);

			RecordItemCollectionViewModelController collectionViewModelController
				= new RecordItemCollectionViewModelController(services);
			services.AddService(typeof(RecordItemCollectionViewModelController), collectionViewModelController);

			RecordItemCollectionStatusViewModelController collectionStatusViewModelController
				= new RecordItemCollectionStatusViewModelController(services);
			services.AddService(typeof(RecordItemCollectionStatusViewModelController), collectionStatusViewModelController);

			RecordItemCollectionIndicatorViewModelController collectionIndicatorViewModelController
				= new RecordItemCollectionIndicatorViewModelController(services);
			services.AddService(typeof(RecordItemCollectionIndicatorViewModelController), collectionIndicatorViewModelController);

			RecordItemCollectionIndicatorCollectionViewModelController collectionIndicatorCollectionViewModelController
				= new RecordItemCollectionIndicatorCollectionViewModelController(services);
			services.AddService(typeof(RecordItemCollectionIndicatorCollectionViewModelController), collectionIndicatorCollectionViewModelController);

			NotificationBarViewModelController notificationBarViewModelController
				= new NotificationBarViewModelController(services);
			services.AddService(typeof(NotificationBarViewModelController), notificationBarViewModelController);

			ProcessCommandsController processCommandsController
				= new ProcessCommandsController(services);
			services.AddService(typeof(ProcessCommandsController), processCommandsController);

			UiActionCommandsController uiActionCommandsController
				= new UiActionCommandsController(services);
			services.AddService(typeof(UiActionCommandsController), uiActionCommandsController);
		}

		/// <summary>
		/// Enables event response for download commands user triggered.
		/// </summary>
		/// <param name="ui">The window which the bound command will respond to.</param>
		public static void BindProcessCommands(UIElement ui)
		{
			// Does nothing before InitializeService has created the container, or if no
			// ProcessCommandsController is registered.
			if (services != null)
			{
				ProcessCommandsController processCommandsController =
					ServiceProviderExtension.GetService<ProcessCommandsController>(services);

				if (processCommandsController != null)
				{
					processCommandsController.BindCommands(ui);
				}
			}
		}

		/// <summary>
		/// Enables event response for UI-related navigation user triggered
		/// </summary>
		/// <param name="ui">The window which the bound command will respond to.</param>
		public static void BindUiActionCommands(UIElement ui)
		{
			if (services != null)
			{
				UiActionCommandsController uiActionCommandsController =
					ServiceProviderExtension.GetService<UiActionCommandsController>(services);

				// The plain read skips the interlocked call once the flag is set. CompareExchange
				// lets only the caller that changes the flag from 0 to 1 subscribe, so binding
				// many elements still forwards each action once.
				if (uiCommandBound == 0 && Interlocked.CompareExchange(ref uiCommandBound, 1, 0) == 0)
				{
					uiActionCommandsController.UiActionPerformed += uiActionCommandController_UiActionPerformed;
				}

				if (uiActionCommandsController != null)
				{
					uiActionCommandsController.BindCommands(ui);
				}
			}
		}

		/// <summary>
		/// Update missing cover images
		/// </summary>
		public static void UpdateMissingCoverImages()
		{
			// If a reload is still running, the call returns at once. For example, two quick calls
			// start only one reload.
			if (inProcess)
			{
				return;
			}
			inProcess = true;
			// The reload runs on a thread-pool task, so this method returns before the cover
			// images are loaded.
			Task.Factory.StartNew(() =>
			{
				try
				{
					RecordItemViewModelController itemViewModelController = ServiceProviderExtension.GetService<RecordItemViewModelController>(services);
					itemViewModelController.ReloadCoverImages();
				}
				catch (Exception)
				{
					throw;
				}
				finally
				{
					// Cleared in finally, so a failed reload still lets the next call start
					// another one.
					inProcess = false;
				}
			});
		}
		#endregion

		#region UI Action handlers

		/// <summary>
		/// Handler for UiAction Event
		/// </summary>
		/// <param name="sender"></param>
		/// <param name="e"></param>
		private static void uiActionCommandController_UiActionPerformed(object sender, UiActionEventArgs e)
		{
			OnUiActionPerformed(e);
		}

		private static void OnUiActionPerformed(UiActionEventArgs e)
		{
			if (UiActionPerformed != null)
			{
				// The static event passes a null sender; subscribers get the original action only
				// through the event args.
				UiActionPerformed(null, e);
			}
		}
		#endregion

		#region Private Stuff

		#region Status and communication handlers
		private static void RemoteRecordProgressManager_RecordItemStatusChanged(object sender, EventArgs e)
		{
			// The direct cast requires the args to be RecordStatusChangedEventArgs; any other type
			// throws InvalidCastException.
			RecordStatusChangedEventArgs statusEvent = (RecordStatusChangedEventArgs)e;
			
			ServiceProviderExtension.GetService<RecordItemViewModelController>(services).UpdateViewModel(
				statusEvent.RecordDetails, statusEvent.ShowDownloadProgress);
		}

		private static void RecordItemCollectionModelController_CommunicationErrorOccurred(object sender, CommunicationEventArgs e)
		{
			NotificationBarViewModelController notificationBarViewModelController
	= ServiceProviderExtension.GetService<NotificationBarViewModelController>(Services);
			if (notificationBarViewModelController != null)
			{
				// GetViewModel creates the notification bar view model on its first call, so an
				// error can arrive before any UI has asked for it.
				NotificationBarViewModel viewModel = notificationBarViewModelController.GetViewModel();
				if (viewModel != null)
				{
					// With null args, only the icons are switched, and the previous error fields
					// remain.
					if (e != null) // Update Error Message from event
					{
						// Communication codes are checked before IO codes, so a code that matches
						// both tests, such as 0x11, gets the communication error configuration.
						if (isCommunicationsError(e.ErrorCode))
						{
							viewModel.ErrorCode = ErrorConfigs.CommunicationErrorConfig.Code;
							viewModel.ErrorTitle = ErrorConfigs.CommunicationErrorConfig.Title;
							viewModel.TypeErrorDialogForm = ErrorDialogFormTypes.Normal;
							viewModel.URLKnowledgeBaseArticle = ErrorConfigs.CommunicationErrorConfig.KnowledgeBaseURL;
						}
						else if (isIOError(e.ErrorCode))
						{
							viewModel.ErrorCode = ErrorConfigs.IOErrorConfig.Code;
							viewModel.ErrorTitle = ErrorConfigs.IOErrorConfig.Title;
							viewModel.TypeErrorDialogForm = ErrorDialogFormTypes.Normal;
							viewModel.URLKnowledgeBaseArticle = ErrorConfigs.IOErrorConfig.KnowledgeBaseURL;
						}
						else
						{
							viewModel.ErrorCode = ErrorConfigs.GenericErrorConfig.Code;
							viewModel.ErrorTitle = ErrorConfigs.GenericErrorConfig.Title;
							// Only errors that match neither category use the minimized,
							// not-closable dialog type.
							viewModel.TypeErrorDialogForm = ErrorDialogFormTypes.MinimizedNotClosable;
							viewModel.URLKnowledgeBaseArticle = ErrorConfigs.GenericErrorConfig.KnowledgeBaseURL;
						}

						viewModel.ErrorMessage = e.Message;

					}
					// The error icon replaces the notification icon, which also stops back-to-main
					// from showing the notification icon again.
					viewModel.ErrorIconVisible = true;
					viewModel.NotificationIconVisible = false;

				}
			}
		}
		//Check if the error is about network connection 026E0010,026E0020,026E0008,026E0020,026E0040 
		// 000, errorCode = 027600C4 => offline
		// 000, errorCode = 00000040 => offline
		internal static bool isCommunicationsError(int errorCode)
		{
			// True for -2 or -3, or for a positive code with any of the 0x08, 0x10, 0x20 or 0x40
			// bits set. For example, 0x18 gives 0x18 & 0x10 = 0x10, so it is true. Any other
			// negative value is false.
			return errorCode == -2 || errorCode == -3 || (errorCode > 0 && ((errorCode & 0x0010) > 0 || (errorCode & 0x0040) > 0 || (errorCode & 0x0008) > 0 || (errorCode & 0x0020) > 0));

		}

		//Check if the error is about file IO 00000001,00000002,00000004
		internal static bool isIOError(int errorCode)
		{
			// True for a positive code with any of the 0x01, 0x02 or 0x04 bits set. For example,
			// 0x04 is true, 0x08 is false, and every negative code is false.
			return errorCode > 0 && ((errorCode & 0x0001) > 0 || (errorCode & 0x0002) > 0 || (errorCode & 0x0004) > 0);

		}

		/// <summary>
		/// Restoring communication hides the error icon and shows the notification icon again, but
		/// leaves the stored error fields as they were.
		/// </summary>
		private static void RecordItemCollectionModelController_CommunicationRestored(object sender, EventArgs e)
		{
			NotificationBarViewModelController notificationBarViewModelController
= ServiceProviderExtension.GetService<NotificationBarViewModelController>(Services);
			if (notificationBarViewModelController != null)
			{
				NotificationBarViewModel viewModel = notificationBarViewModelController.GetViewModel();
				if (viewModel != null)
				{
					viewModel.ErrorIconVisible = false;
					viewModel.NotificationIconVisible = true;
				}
			}
		}

		#endregion

		#endregion
	}
}
