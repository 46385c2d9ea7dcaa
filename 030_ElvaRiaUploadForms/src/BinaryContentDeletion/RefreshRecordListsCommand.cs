/*
 * Provides an ICommand that refreshes the record lists. Executing it starts two independent
 * background tasks: one asks the IDataModelController to update its data models, the other asks
 * the ILibraryContentDeleter to begin a deletion with a new LibraryContentDeletionState. Both
 * services are resolved through this object's ServiceContainer, which falls back to the provider
 * given to the constructor. After RegisteryDataModelController hooks a controller, a start for all
 * records disables the command, and completion or abort enables it again. PerformFirstRun starts
 * the same two tasks but initializes the data models instead of updating them.
 */
using System;
using System.Windows.Input;
using System.ComponentModel.Design;
using System.ComponentModel;
using System.Threading.Tasks;
using ElvaRia.Library.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    internal class RefreshRecordListsCommand : IDisposable, IServiceProvider, ICommand, INotifyPropertyChanged
    {
        private bool disposed;
        private ServiceContainer services;

        #region IDisposable Members

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// disposing is not consulted, so the container is released from the finalizer too, and any
        /// exception it throws is swallowed.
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

        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }

            return null;
        }

        #endregion

        public RefreshRecordListsCommand(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);

            // The command starts enabled, so it can run before any controller event arrives.
            this.canExecute = true;
        }

        #region ICommand Members

        /// <summary>
        /// The event is implemented explicitly over a private delegate field so that
        /// OnCanExecuteChanged can raise it.
        /// </summary>
        event EventHandler ICommand.CanExecuteChanged
        {
            add
            {
                this.canExecuteChangedHandler += value;
            }
            remove
            {
                this.canExecuteChangedHandler -= value;
            }
        }

        /// <summary>
        /// The parameter is ignored; the result is only the current flag.
        /// </summary>
        bool ICommand.CanExecute(object parameter)
        {
            return this.canExecute;
        }

        /// <summary>
        /// The two tasks are neither awaited nor ordered, so the update and the deletion may
        /// overlap or finish in either order. Execute leaves CanExecute unchanged; disabling only
        /// comes from a controller's ProcessStarted event. An exception in either task, including a
        /// failed service lookup, is swallowed.
        /// </summary>
        void ICommand.Execute(object parameter)
        {
            Task.Factory.StartNew(() =>
            {
                try
                {
                    ServiceProviderExtension.GetService<IDataModelController>(this).UpdateDataModels();
                }
                catch
                {
                }
            });
            Task.Factory.StartNew(() =>
            {
                try
                {
                    ILibraryContentDeleter deleter = ServiceProviderExtension.GetService<ILibraryContentDeleter>(this);
                    LibraryContentDeletionState state = new LibraryContentDeletionState();
                    deleter.BeginDeletion(state);
                }
                catch
                {
                }
            });
        }
        #endregion

        #region INotifyPropertyChanged Members

        public event PropertyChangedEventHandler PropertyChanged;

        protected virtual void OnPropertyChanged(string propertyName)
        {
            if (this.PropertyChanged != null)
            {
                this.PropertyChanged(this, new PropertyChangedEventArgs(propertyName));
            }
        }

        #endregion

        #region Properties

        /// <summary>
        /// Assigning the current value does nothing, so repeated events send no duplicate
        /// notifications. On a change, PropertyChanged is raised before CanExecuteChanged.
        /// </summary>
        public bool CanExecute
        {
            get
            {
                return this.canExecute;
            }
            set
            {
                if (this.canExecute != value)
                {
                    this.canExecute = value;

                    this.OnPropertyChanged("CanExecute");
                    this.OnCanExecuteChanged(EventArgs.Empty);
                }
            }
        }

        #endregion

        #region Fields

        private EventHandler canExecuteChangedHandler;
        private bool canExecute;

        #endregion

        #region Destructors

        ~RefreshRecordListsCommand()
        {
            this.Dispose(false);
        }

        #endregion

        #region Event Handling

        /// <summary>
        /// Each call adds another subscription, so registering the same controller twice makes each
        /// handler run twice per event.
        /// </summary>
        public void RegisteryDataModelController(IDataModelController dataModelCtrl)
        {
            dataModelCtrl.ProcessStarted += new EventHandler<DataModelControllerEventArgs>(dataModelCtrl_ProcessStarted);
            dataModelCtrl.ProcessCompleted += new EventHandler<DataModelControllerEventArgs>(dataModelCtrl_ProcessCompleted);
            dataModelCtrl.ProcessAborted += new EventHandler<DataModelControllerEventArgs>(dataModelCtrl_ProcessAborted);
        }

        public void UnregisterDataModelController(IDataModelController dataModelCtrl)
        {
            // A new delegate to the same method on the same instance compares equal to the one
            // added, so these removals detach the handlers that registration attached.
            dataModelCtrl.ProcessStarted -= new EventHandler<DataModelControllerEventArgs>(dataModelCtrl_ProcessStarted);
            dataModelCtrl.ProcessCompleted -= new EventHandler<DataModelControllerEventArgs>(dataModelCtrl_ProcessCompleted);
            dataModelCtrl.ProcessAborted -= new EventHandler<DataModelControllerEventArgs>(dataModelCtrl_ProcessAborted);
        }

        /// <summary>
        /// Uses the same two-task pattern as Execute, but the data-model task casts the controller
        /// to LibraryDataModelController and calls InitializeDataModels.
        /// </summary>
        public void PerformFirstRun()
        {
            Task.Factory.StartNew(() =>
            {
                try
                {
                    (ServiceProviderExtension.GetService<IDataModelController>(this) as LibraryDataModelController).InitializeDataModels();
                }
                catch
                {
                }
            });
            Task.Factory.StartNew(() =>
            {
                try
                {
                    ILibraryContentDeleter deleter = ServiceProviderExtension.GetService<ILibraryContentDeleter>(this);
                    LibraryContentDeletionState state = new LibraryContentDeletionState();
                    deleter.BeginDeletion(state);
                }
                catch
                {
                }
            });
        }

        private void OnCanExecuteChanged(EventArgs e)
        {
            if (this.canExecuteChangedHandler != null)
            {
                this.canExecuteChangedHandler(this, e);
            }
        }

        /// <summary>
        /// Events for partial processes are ignored; only runs that include all records change the
        /// command's state.
        /// </summary>
        private void dataModelCtrl_ProcessStarted(object sender, DataModelControllerEventArgs e)
        {
            if (!e.IncludingAllRecords)
            {
                return;
            }

            // The flag is set inside the delegate passed to UiInvokeExtensioncs.Dispatch, so both
            // notifications are raised from that dispatched call.
            UiInvokeExtensioncs.Dispatch(() =>
            {
                // disable commands when currently the datamodel is updating
                this.CanExecute = false;
            });
        }

        private void dataModelCtrl_ProcessCompleted(object sender, DataModelControllerEventArgs e)
        {
            if (!e.IncludingAllRecords)
            {
                return;
            }

            UiInvokeExtensioncs.Dispatch(() =>
            {
                // if the datamodel update is finished, enable this command back
                this.CanExecute = true;
            });
        }

        /// <summary>
        /// An abort is handled like completion, so an aborted update does not leave the command
        /// disabled.
        /// </summary>
        private void dataModelCtrl_ProcessAborted(object sender, DataModelControllerEventArgs e)
        {
            if (!e.IncludingAllRecords)
            {
                return;
            }

            UiInvokeExtensioncs.Dispatch(() =>
            {
                // if the datamodel update is aborted, enable this command back
                this.CanExecute = true;
            });
        }
        #endregion
    }
}
