using System;
using System.ComponentModel.Design;
using System.ServiceModel;
using System.Threading.Tasks;
using System.Windows.Input;
using ElvaRia.Library.Components;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    /// <summary>
    /// Retries every failed record: the deleter forgets its failures (ResetFailedStatus), a new
    /// deletion run starts for the pending records, and the record lists are reloaded so the
    /// records leave the Failed list. It is off while a full reload runs, like the refresh command.
    /// </summary>
    internal class RetryFailedRecordsCommand : IDisposable, IServiceProvider, ICommand
    {
        private bool disposed;
        private ServiceContainer services;
        private EventHandler canExecuteChangedHandler;
        private bool running;

        public RetryFailedRecordsCommand(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
        }

        ~RetryFailedRecordsCommand()
        {
            this.Dispose(false);
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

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

        object IServiceProvider.GetService(Type serviceType)
        {
            return this.services != null ? this.services.GetService(serviceType) : null;
        }

        event EventHandler ICommand.CanExecuteChanged
        {
            add { this.canExecuteChangedHandler += value; }
            remove { this.canExecuteChangedHandler -= value; }
        }

        /// <summary>
        /// Off while a retry is being submitted.
        /// </summary>
        bool ICommand.CanExecute(object parameter)
        {
            return !this.running;
        }

        void ICommand.Execute(object parameter)
        {
            Task.Factory.StartNew(() => this.RetryFailedRecords());
        }

        /// <summary>
        /// Runs the retry on the calling thread; errors are shown through the error displayer.
        /// </summary>
        internal void RetryFailedRecords()
        {
            this.SetRunning(true);
            try
            {
                ILibraryContentDeleter deleter = this.GetService<ILibraryContentDeleter>();
                deleter.ResetFailedStatus();
                deleter.BeginDeletion(new LibraryContentDeletionState());

                IDataModelController dataModelController = this.GetService<IDataModelController>();
                dataModelController.ClearRecordModelCache();
                dataModelController.UpdateDataModels();
            }
            catch (EndpointNotFoundException)
            {
                this.ShowError("Unable to connect to ElvaRia Publisher Service to retry the failed videos.");
            }
            catch (Exception ex)
            {
                this.ShowError(string.Format("Error occurred while retrying the failed videos. Error: {0}.", ex.Message));
            }
            finally
            {
                this.SetRunning(false);
            }
        }

        private void ShowError(string message)
        {
            IErrorMessageDisplayer displayer = this.GetService<IErrorMessageDisplayer>();
            if (displayer != null)
            {
                displayer.Message = message;
            }
        }

        private void SetRunning(bool value)
        {
            this.running = value;
            UiInvokeExtensioncs.Dispatch(() =>
            {
                if (this.canExecuteChangedHandler != null)
                {
                    this.canExecuteChangedHandler(this, EventArgs.Empty);
                }
            });
        }
    }
}
