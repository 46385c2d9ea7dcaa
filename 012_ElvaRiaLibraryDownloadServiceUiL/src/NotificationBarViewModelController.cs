using System;
using System.Collections.Specialized;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Windows.Forms;
using System.Windows.Threading;

using ElvaRia.Library.DownloadService.Client;
using ServiceProviderExtension = ElvaRia.Upload.Components.IServiceProviderExtension;


namespace ElvaRia.Library.DownloadService.Ui.Logic
{
	/// <summary>
	/// Action Extension for Callback
	/// </summary>
	public static class ActionExtension
	{
		/// <summary>
		/// BaseForm
		/// </summary>
		public static Form BaseForm { get; set; }

		/// <summary>
		/// Dispatcher
		/// </summary>
		public static Dispatcher Dispatcher { get; set; }

		/// <summary>
		/// Callback Handler
		/// </summary>
		/// <param name="callback"></param>
		public static void Dispatch(this Action callback)
		{
			// Runs the callback on the WPF dispatcher and then on the form. When both are set it
			// runs twice, so callbacks must give the same result when repeated. Exceptions from
			// either are swallowed, and with neither set the callback never runs.
			try
			{
				if (Dispatcher != null)
				{
					Dispatcher.Invoke(callback);
				}
			}
			catch
			{ 
			}
			try
			{
				if (BaseForm != null)
				{
					BaseForm.Invoke(callback);
				}
			}
			catch 
			{
			}
		}
	}

	/// <summary>
	/// This is the Controller to access/update the ViewModel of NotificationBarViewModel.
	/// </summary>
	public sealed class NotificationBarViewModelController : IDisposable, IServiceProvider
	{
		private bool disposed = false;
		private ServiceContainer services = null;

		/// <summary>
		/// Guards the one-time creation in GetViewModel.
		/// </summary>
		private object accessLock;
		private RecordItemCollectionSet model;
		private NotificationBarViewModel viewModel;

		#region IDisposable Members

		/// <summary>
		/// Releases all resources used by this controller.
		/// </summary>
		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Releases the unmanaged resources used by this controller and optionally releases the managed resources.
		/// </summary>
		/// <param name="disposing"></param>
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
		
		/// <summary>
		/// Gets the service object of the specified type.
		/// </summary>
		/// <param name="serviceType"></param>
		/// <returns></returns>
		object IServiceProvider.GetService(Type serviceType)
		{
			if (services != null)
			{
				return services.GetService(serviceType);
			}

			return null;
		}

		#endregion

		#region Constructor/Destructor

		/// <summary>
		/// Constructor
		/// </summary>
		/// <param name="parentProvider">Parent ServiceProvider instance.</param>
		public NotificationBarViewModelController(IServiceProvider parentProvider)
		{
			services = new ServiceContainer(parentProvider);
			accessLock = new object();
		}

		/// <summary>
		/// Destructor
		/// </summary>
		~NotificationBarViewModelController()
		{
			Dispose(false);
		}

		#endregion

		#region Methods

		/// <summary>
		/// Get notification bar view model.
		/// </summary>
		/// <returns>The associated view model with the notification bar.</returns>
		public NotificationBarViewModel GetViewModel()
		{
			// The first call subscribes to the collection set and builds the view model, and later
			// calls return the same instance. The set must hold at least one collection, since
			// index 0 feeds the indicator.
			lock (accessLock)
			{
				if (viewModel == null)
				{
					RecordItemCollectionSet itemCollectionSetModel
						= ServiceProviderExtension.GetService<RecordItemCollectionSetModelController>(this).GetModel();

					itemCollectionSetModel.PropertyChanged +=
						new PropertyChangedEventHandler(model_PropertyChanged);

					itemCollectionSetModel.ItemCollections.CollectionChanged += 
						new NotifyCollectionChangedEventHandler(ItemCollections_CollectionChanged);

					model = itemCollectionSetModel;

					// Create view model
					viewModel = new NotificationBarViewModel()
					{
						NotificationIndicator =
							ServiceProviderExtension.GetService<RecordItemCollectionIndicatorViewModelController>(this)
								.GetViewModel(itemCollectionSetModel.ItemCollections[0], RecordItemCollectionTypes.GroupedNewRecordCollection)
					};
				}
			}

			return viewModel;
		}
		#endregion

		#region Events

		/// Called when any PropertyChanged on ItemCollection
		void model_PropertyChanged(object sender, PropertyChangedEventArgs e)
		{
			// The set's events are subscribed before model is assigned, so an early event is
			// ignored.
			if (viewModel == null || model == null)
			{
				return;
			}

			if (e.PropertyName == "ItemAvailable")
			{
				// Only ItemAvailable is mirrored. The change goes through Dispatch so the view
				// model is updated on the UI thread.
				Action callback = () =>
				{
					viewModel.ItemAvailable = model.ItemAvailable;
				};

				callback.Dispatch();
			}
		}

		/// Called when some items on ItemCollections changed (added/removed).
		void ItemCollections_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
		{
		}


		/// Called when any PropertyChanged on an ItemCollection within the set.
		void itemCollection_PropertyChanged(object sender, PropertyChangedEventArgs e)
		{
		}
		#endregion
	}

}
