/*
 * Binds the indicator and back-to-main routed commands and turns each execution into a
 * UiActionPerformed event that carries a collection type. The indicator handler reads the type
 * from the RecordItemCollection behind the indicator view model passed as the parameter. The
 * back-to-main handler first resets the caption area of the NotificationBarViewModel it receives
 * and then reports GroupedNewRecordCollection. Bindings are created once and shared by every
 * element passed to BindCommands.
 */
using System;
using System.ComponentModel.Design;
using System.Windows;
using System.Windows.Input;

using ElvaRia.Library.DownloadService.Client;

namespace ElvaRia.Library.DownloadService.Ui.Logic
{
	/// <summary>
	/// Event Args for UI Action event
	/// </summary>
	public class UiActionEventArgs : EventArgs
	{
		/// <summary>
		/// Tells subscribers which record collection the user navigated to.
		/// </summary>
		public RecordItemCollectionTypes CollectionType { get; set; }
	}

	/// <summary>
	/// This class controls the UI response of navigation driven by user action. 
	/// Including the "indicator" and "back button" functions.
	/// </summary>
	internal class UiActionCommandsController : IDisposable, IServiceProvider
	{
		private bool disposed = false;
		private ServiceContainer services = null;

		/// <summary>
		/// Stays null until the first BindCommands call, then is reused for every bound element.
		/// </summary>
		private CommandBinding indicatorCommandBinding = null;
		private CommandBinding backToMainCommandBinding = null;

		#region IDisposable Members

		public void Dispose()
		{
			Dispose(true);
			GC.SuppressFinalize(this);
		}

		/// <summary>
		/// Releases only the service container and swallows its exceptions. The disposed flag makes
		/// repeated calls no-ops.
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
			if (services != null)
			{
				return services.GetService(serviceType);
			}

			return null;
		}

		#endregion

		#region Events
		/// <summary>
		/// Event for UI Action
		/// </summary>
		public event EventHandler<UiActionEventArgs> UiActionPerformed;
		#endregion

		#region BindCommands

		/// <summary>
		/// Constructor.
		/// </summary>
		/// <param name="parentProvider">Parent ServiceProvider instance.</param>
		public UiActionCommandsController(IServiceProvider parentProvider)
		{
			services = new ServiceContainer(parentProvider);
		}

		~UiActionCommandsController()
		{
			Dispose(false);
		}
		/// <summary>
		/// Binds a specified UI control to the navigation Commands.
		/// </summary>
		/// <param name="ui">The <see cref="UIElement"/> to be bound.</param>
		public void BindCommands(UIElement ui)
		{
			// Handlers are attached only when the binding is first created, so binding several
			// elements does not raise the event more than once per execution.
			if (indicatorCommandBinding == null)
			{
				indicatorCommandBinding = new CommandBinding(UiActionCommands.IndicatorCommand);
				indicatorCommandBinding.CanExecute +=
					new CanExecuteRoutedEventHandler(indicatorCommandBinding_CanExecute);
				indicatorCommandBinding.Executed +=
					new ExecutedRoutedEventHandler(indicatorCommandBinding_Executed);
			}
			ui.CommandBindings.Add(indicatorCommandBinding);

			if (backToMainCommandBinding == null)
			{
				backToMainCommandBinding = new CommandBinding(UiActionCommands.BackToMainCommand);
				backToMainCommandBinding.CanExecute +=
					new CanExecuteRoutedEventHandler(backToMainCommandBinding_CanExecute);
				backToMainCommandBinding.Executed +=
					new ExecutedRoutedEventHandler(backToMainCommandBinding_Executed);
			}
			ui.CommandBindings.Add(backToMainCommandBinding);
		}

		#endregion

		#region Indicator command response methods
		/// <summary>
		/// Raises only when someone has subscribed, and passes this controller as the sender.
		/// </summary>
		private void OnUiActionPerformed(UiActionEventArgs e)
		{
			if (UiActionPerformed != null)
			{
				UiActionPerformed(this, e);
			}
		}

		private void indicatorCommandBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
			e.CanExecute = true;
		}

		private void indicatorCommandBinding_Executed(object sender, ExecutedRoutedEventArgs e)
		{
			// The parameter must be a RecordItemCollectionIndicatorViewModel that has a
			// collection; otherwise no event is raised.
			RecordItemCollectionIndicatorViewModel model = e.Parameter as RecordItemCollectionIndicatorViewModel;
			if (model == null)
			{
				return;
			}

			RecordItemCollection itemCollection = model.RecordItemCollection;
			if (itemCollection == null)
			{
				return;
			}

			// The type comes from the collection itself, not from the indicator view model.
			RecordItemCollectionTypes collectionType = itemCollection.ItemType;
			
			OnUiActionPerformed(new UiActionEventArgs()
			{
				CollectionType = collectionType
			});
		}

		private void backToMainCommandBinding_CanExecute(object sender, CanExecuteRoutedEventArgs e)
		{
			e.CanExecute = true;
		}

		private void backToMainCommandBinding_Executed(object sender, ExecutedRoutedEventArgs e)
		{
			// Back-to-main expects the NotificationBarViewModel as the parameter; anything else is
			// ignored.
			NotificationBarViewModel model = e.Parameter as NotificationBarViewModel;

			if (model == null)
			{
				return;
			}

			// Reset UI

			model.Caption = model.ApplicationName;
			// The caption goes back to the application name with an 8-unit left margin, and the
			// back icon is hidden.
			model.CaptionMargin = new Thickness(8, 0, 0, 0);
			model.BackIconVisible = false;

			// The notification icon is shown again only when items are available and no error is
			// displayed. For example, if ItemAvailable and ErrorIconVisible are both true, the
			// icon is left as it was.
			if (model.ItemAvailable && !model.ErrorIconVisible)
			{
				model.NotificationIconVisible = true;
			}

			// Back-to-main always reports the grouped new-record collection, whatever view the
			// user came from.
			OnUiActionPerformed(new UiActionEventArgs()
			{
				CollectionType = RecordItemCollectionTypes.GroupedNewRecordCollection
			});
		}
		#endregion
	}
}
