using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel.Design;
using System.Windows.Input;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Commands
{
    /// <summary>
    /// This class implements ICommand interface for cortrol cancel button.
    /// </summary>
    internal class CancelRemovalProcessCommand : IDisposable, IServiceProvider, ICommand
    {
        #region Fields

        private bool disposed;
        private ServiceContainer services;
        private bool canExecute;
        private EventHandler canExecuteChangedHandler;

        /// <summary>
        /// Parameters of runs that have started and not yet completed or aborted. The list is
        /// filled from the remover's events on worker threads, and access is locked on the list
        /// itself.
        /// </summary>
        private List<Models.LibraryDataRemoverParameter> libraryDataRemoverParameters;

        #endregion Fields

        #region Constructors

        /// <summary>
        /// Constructor.
        /// </summary>
        /// <param name="parentProvider"></param>
        public CancelRemovalProcessCommand(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            this.canExecute = false;
            this.libraryDataRemoverParameters = new List<Models.LibraryDataRemoverParameter>();

            // The remover must already be available from parentProvider; the command listens to it
            // from construction on.
            ILibraryDataRemover libraryDataRemover = parentProvider.GetService<ILibraryDataRemover>();
            libraryDataRemover.ProcessStarted += this.libraryDataRemover_ProcessStarted;
            libraryDataRemover.ProcessCompleted += this.libraryDataRemover_ProcessCompleted;
            libraryDataRemover.ProcessAborted += this.libraryDataRemover_ProcessAborted;
        }

        /// <summary>
        /// Destructor.
        /// </summary>
        ~CancelRemovalProcessCommand()
        {
            this.Dispose(false);
        }

        #endregion Constructors

        #region Methods for implementing IDisposable interface

        /// <summary>
        /// This method is the implementation of Dispose method of IDisposable interface.
        /// This method prepares the instance for being released by garbage collector thread.
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// This method realizes the process of Disposing.
        /// </summary>
        /// <param name="disposing">true: The instance is being disposed. 
        /// false: The destructor is being called.</param>
        protected virtual void Dispose(bool disposing)
        {
            if (this.disposed == false)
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

        #endregion Methods for implementing IDisposable interface

        #region Methods for implementing IServiceProvider

        /// <summary>
        /// Methods for implementing IServiceProvider interface.
        /// </summary>
        /// <param name="serviceType"></param>
        /// <returns></returns>
        object IServiceProvider.GetService(Type serviceType)
        {
            return (this.services != null) ? this.services.GetService(serviceType) : null;
        }

        #endregion Methods for implementing IServiceProvider

        #region Methods for implementing ICommand interface

        /// <summary>
        /// The parameter is ignored; the result depends only on the last process event or Execute
        /// call.
        /// </summary>
        bool ICommand.CanExecute(object parameter)
        {
            return this.canExecute;
        }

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

        void ICommand.Execute(object parameter)
        {
            ILibraryDataRemover libraryDataRemover = this.GetService<ILibraryDataRemover>();
            // Iterates a copy because the event callbacks add and remove entries from worker
            // threads while this loop runs.
            foreach (Models.LibraryDataRemoverParameter m in this.libraryDataRemoverParameters.ToList())
            {
                // Only requests a stop; each run ends after its current record.
                libraryDataRemover.StopRemoving(m);
            }
            // Disabled right away, before the runs have actually ended.
            this.canExecute = false;
            this.RaiseCanExecuteChangedEvent();
        }

        #endregion Methods for implementing ICommand interface

        #region Methods for raising events

        /// <summary>
        /// This method raises CanExecuteChanged event.
        /// </summary>
        private void OnCanExecuteChanged(EventArgs e)
        {
            if (this.canExecuteChangedHandler != null)
            {
                this.canExecuteChangedHandler(this, e);
            }
        }

        #endregion Methods for raising events

        #region Helper methods

        /// <summary>
        /// This method raises CanExecuteChanged event.
        /// </summary>
        private void RaiseCanExecuteChangedEvent()
        {
            Action action = () =>
            {
                this.OnCanExecuteChanged(EventArgs.Empty);
            };
            // Process events arrive on thread-pool threads, so CanExecuteChanged is raised through
            // DispatchWpf rather than on the calling thread.
            action.DispatchWpf();
        }

        #endregion Helper methods

        #region Event callback methods

        /// <summary>
        /// This method is a callback for recieving ProcessStarted event.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void libraryDataRemover_ProcessStarted(object sender, Models.LibraryDataRemoverEventArgs e)
        {
            Models.LibraryDataRemoverParameter para = e.Parameter;
            lock (this.libraryDataRemoverParameters)
            {
                // Keeps a single entry per parameter if ProcessStarted arrives more than once for
                // it.
                if (this.libraryDataRemoverParameters.Contains(para) == false)
                {
                    this.libraryDataRemoverParameters.Add(para);
                }
            }
            this.canExecute = true;
            this.RaiseCanExecuteChangedEvent();
        }

        /// <summary>
        /// This method is a callback for recieving ProcessCompleted event.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void libraryDataRemover_ProcessCompleted(object sender, Models.LibraryDataRemoverEventArgs e)
        {
            Models.LibraryDataRemoverParameter para = e.Parameter;
            lock (this.libraryDataRemoverParameters)
            {
                if (this.libraryDataRemoverParameters.Contains(para) == true)
                {
                    this.libraryDataRemoverParameters.Remove(para);
                }
            }
            // Any completed run disables the command, even when other parameters are still in the
            // list.
            this.canExecute = false;
            this.RaiseCanExecuteChangedEvent();
        }

        /// <summary>
        /// This method is a callback for recieving ProcessAborted event.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void libraryDataRemover_ProcessAborted(object sender, Models.LibraryDataRemoverEventArgs e)
        {
            Models.LibraryDataRemoverParameter para = e.Parameter;
            lock (this.libraryDataRemoverParameters)
            {
                if (this.libraryDataRemoverParameters.Contains(para) == true)
                {
                    this.libraryDataRemoverParameters.Remove(para);
                }
            }
            // Aborted and stopped runs are handled like completed ones: they leave the list and
            // disable the command.
            this.canExecute = false;
            this.RaiseCanExecuteChangedEvent();
        }

        #endregion Event callback methods
    }
}
