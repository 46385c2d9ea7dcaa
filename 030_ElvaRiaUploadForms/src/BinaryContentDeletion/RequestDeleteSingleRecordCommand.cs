/*
 * Provides a WPF command that asks the library content deleter to delete one record's binary
 * content, running the request on a thread-pool thread. A record is tracked in processingModels
 * while its request runs, which both blocks a second concurrent request for it and makes
 * CanExecute return false. CanExecuteChanged is raised through UiInvokeExtensioncs.Dispatch when a
 * record enters and leaves that list. Errors are reported through the displayer services rather
 * than thrown.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.ServiceModel;
using System.Threading;
using System.Windows.Input;
using ElvaRia.Library.Components;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    internal class RequestDeleteSingleRecordCommand : IDisposable, IServiceProvider, ICommand
    {
        private bool disposed = false;
        private ServiceContainer services;

        /// <summary>
        /// Backing delegate for the explicitly implemented CanExecuteChanged event.
        /// </summary>
        EventHandler canExecuteChangedHandler;

        /// <summary>
        /// Records with a request in progress. It doubles as the lock object for the worker
        /// thread's check-and-add and remove.
        /// </summary>
        List<RecordModel> processingModels;

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    services.Dispose();
                }
                catch
                {
                }

                this.disposed = true;
            }
        }

        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }

            return null;
        }

        /// <summary>
        /// A parameter that is not a RecordModel, including null, reports executable. Execute,
        /// however, rejects it with ArgumentException.
        /// </summary>
        bool ICommand.CanExecute(object parameter)
        {
            var recordModel = parameter as RecordModel;
            if (recordModel == null)
            {
                return true;
            }

            return CanRequestDeleteSingleRecordExecute(recordModel);
        }

        event EventHandler ICommand.CanExecuteChanged
        {
            add { canExecuteChangedHandler += value; }
            remove { canExecuteChangedHandler -= value; }
        }

        void ICommand.Execute(object parameter)
        {
            var recordModel = parameter as RecordModel;
            if (recordModel == null)
            {
                throw new ArgumentException("parameter must be of type RecordModel.");
            }

            RequestDeleteSingleRecord(recordModel);
        }

        public RequestDeleteSingleRecordCommand(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
            processingModels = new List<RecordModel>();
        }

        ~RequestDeleteSingleRecordCommand()
        {
            Dispose(false);
        }

        private void OnCanExecuteChanged(EventArgs e)
        {
            if (canExecuteChangedHandler != null)
            {
                canExecuteChangedHandler(this, e);
            }
        }

        /// <summary>
        /// The event is raised through UiInvokeExtensioncs.Dispatch because this method is called
        /// from the thread-pool worker.
        /// </summary>
        private void SignalRevaluateCanExecuteState()
        {
            UiInvokeExtensioncs.Dispatch(() => OnCanExecuteChanged(EventArgs.Empty));
        }

        private bool CanRequestDeleteSingleRecordExecute(RecordModel recordModel)
        {
            if (processingModels.Contains(recordModel))
            {
                return false;
            }

            return true;
        }

        /// <summary>
        /// Returns at once. The work item re-checks processingModels under the lock, so two quick
        /// clicks on the same record produce only one deletion request.
        /// </summary>
        private void RequestDeleteSingleRecord(RecordModel recordModel)
        {
            ThreadPool.QueueUserWorkItem((obj) =>
            {
                RecordViewViewModel viewModel = null;
                lock (processingModels)
                {
                    if (processingModels.Contains(recordModel))
                    {
                        return;
                    }
                    processingModels.Add(recordModel);
                }
                // Raised after adding, so bound buttons for this record reevaluate CanExecute and
                // disable.
                SignalRevaluateCanExecuteState();

                try
                {
                    var viewModelController = this.GetService<RecordViewViewModelController>();
                    viewModel = ((IViewModelController)viewModelController).GetViewModel(recordModel) as RecordViewViewModel;
                    // The view model flag is set before the request and cleared in finally only if
                    // the view model was obtained.
                    viewModel.SingleDeletionProcessing = true;

                    var deleter = this.GetService<ILibraryContentDeleter>();
                    // One deletion state carrying a single-element id array, e.g. { 57 } for
                    // record 57.
                    var deletionState = new LibraryContentDeletionState() { RecordIds = new int[] { recordModel.Id } };
                    deleter.BeginDeletion(deletionState);

                    // Only a Failed record changes view, moving to ReadyToDelete after the request
                    // is submitted; every other view type is left unchanged.
                    switch (recordModel.ViewType)
                    {
                        case RecordListViewTypes.Failed:
                            recordModel.ViewType = RecordListViewTypes.ReadyToDelete;
                            break;
                        case RecordListViewTypes.ReadyToDelete:
                            break;
                        case RecordListViewTypes.Deleted:
                            break;
                        case RecordListViewTypes.Undefined:
                            break;
                        default:
                            break;
                    }
                }
                catch (EndpointNotFoundException)
                {
                    // A missing endpoint gets its own message and goes only to the error
                    // displayer.
                    var msg = "Unable to connect to ElvaRia Publisher Service to request video binary content deletion.";
                    this.GetService<IErrorMessageDisplayer>().Message = msg;
                }
                catch (Exception ex)
                {
                    // Any other exception's message is sent to both the general displayer and the
                    // error displayer.
                    var msg = string.Format("Error occurred while submitting binary content deletion request to ElvaRia Publisher Service. Error: {0}.", ex.Message);
                    this.GetService<IDisplayer>().Message = msg;
                    this.GetService<IErrorMessageDisplayer>().Message = msg;
                }
                finally
                {
                    // Keeps the record in processingModels for two more seconds after the request
                    // ends, so the command stays disabled briefly before it can be run again.
                    Thread.Sleep(2000);
                    lock (processingModels)
                    {
                        if (processingModels.Contains(recordModel))
                        {
                            processingModels.Remove(recordModel);
                        }
                    }
                    SignalRevaluateCanExecuteState();
                    // Cleared last, after the CanExecute reevaluation has been dispatched.
                    if (viewModel != null)
                    {
                        viewModel.SingleDeletionProcessing = false;
                    }
                }
            }, recordModel);
        }
    }
}
