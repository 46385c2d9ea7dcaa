/*
 * Drives a single Sync/Stop button for the file sync process. ExecuteCommand starts the process
 * when none is running and requests a stop otherwise. The running and stopping flags change only
 * under accessLock, and running becomes true only when the controller raises ProcessStarted, not
 * when Start is called. ProcessCompleted and ProcessAborted both clear the flags and restore the
 * "Sync" label. Every change to the view model's label and enabled state goes through
 * DispatchUtil.Dispatch.
 */
using System;
using System.ComponentModel.Design;
using System.Threading;
using System.Windows;
using ElvaRia.Upload.Accelerate.Wpf.ViewModels;
using ElvaRia.Upload.Accelerate.UiLogic;
using ElvaRia.Upload.Components.Controller;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Accelerate.Wpf.Helper;

namespace ElvaRia.Upload.Accelerate.Wpf.ViewModelControllers
{
    class LibrarySyncCommandViewModelController : IDisposable, IServiceProvider
    {
        private const string SYNC_TEXT = "Sync";
        private const string STOP_TEXT = "Stop";
        private const string STOPPING_TEXT = "Stopping...";
        private bool disposed;
        private ServiceContainer services;
        private object accessLock;
        /// <summary>
        /// True from ProcessStarted until ProcessCompleted or ProcessAborted. ExecuteCommand reads
        /// it to decide between starting and stopping.
        /// </summary>
        private bool running;
        /// <summary>
        /// Set once a stop has been requested, so a further press while stopping does nothing. Any
        /// process event clears it.
        /// </summary>
        private bool stopping;
        private Lazy<LibrarySyncCommandViewModel> lazyViewModel;

        #region IDisposable Members

        public void Dispose()
        {
            this.Dispose(disposing: true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    if (disposing)
                    {
                        FileSyncProcessController fileSyncProcCtrl = this.GetService<FileSyncProcessController>();
                        fileSyncProcCtrl.ProcessAborted -= new EventHandler<ProcessAbortedEventArgs>(this.fileSyncProcCtrl_ProcessAborted);
                        fileSyncProcCtrl.ProcessCompleted -= new EventHandler(this.fileSyncProcCtrl_ProcessCompleted);
                        fileSyncProcCtrl.ProcessStarted -= new EventHandler(this.fileSyncProcCtrl_ProcessStarted);
                    }
                    this.services.Dispose();
                }
                catch { }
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
        public LibrarySyncCommandViewModelController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);

            this.accessLock = new object();
            this.running = false;
            this.stopping = false;

            lazyViewModel = new Lazy<LibrarySyncCommandViewModel>(LazyThreadSafetyMode.ExecutionAndPublication);

            FileSyncProcessController fileSyncProcCtrl = this.GetService<FileSyncProcessController>();
            fileSyncProcCtrl.ProcessAborted += new EventHandler<ProcessAbortedEventArgs>(this.fileSyncProcCtrl_ProcessAborted);
            fileSyncProcCtrl.ProcessCompleted += new EventHandler(this.fileSyncProcCtrl_ProcessCompleted);
            fileSyncProcCtrl.ProcessStarted += new EventHandler(this.fileSyncProcCtrl_ProcessStarted);
        }

        ~LibrarySyncCommandViewModelController()
        {
            this.Dispose(false);
        }

        /// <summary>
        /// Every call resets the label to "Sync" and enables the button, whatever the current
        /// running state is.
        /// </summary>
        public LibraryViewModel GetViewModel()
        {
            LibrarySyncCommandViewModel viewModel = lazyViewModel.Value;

            DispatchUtil.Dispatch(() =>
            {
                viewModel.Text = SYNC_TEXT;
                viewModel.CanExecuteCommand = true;
            });

            return viewModel;
        }

        public bool CanExecuteCommand()
        {
            return true;
        }

        /// <summary>
        /// There are three cases. When not running, the process is started. When running and not
        /// yet stopping, Stop is called and the button becomes a disabled "Stopping...". When
        /// already stopping, nothing happens. Until ProcessStarted arrives, running is still false,
        /// so a press in that window takes the start branch again.
        /// </summary>
        public void ExecuteCommand()
        {
            FileSyncProcessController procCtrl = this.GetService<FileSyncProcessController>();

            lock (accessLock)
            {
                if (!running)
                {
                    procCtrl.Start(false);
                }
                else if (!stopping)
                {
                    stopping = true;
                    procCtrl.Stop();

                    DispatchUtil.Dispatch(() =>
                    {
                        LibrarySyncCommandViewModel viewModel = lazyViewModel.Value;

                        // Keeps the button disabled until ProcessCompleted or ProcessAborted
                        // enables it again.
                        viewModel.CanExecuteCommand = false;
                        viewModel.Text = STOPPING_TEXT;
                    });
                }
            }
        }

        /// <summary>
        /// Switches the button to an enabled "Stop" and clears any leftover stopping flag.
        /// </summary>
        private void fileSyncProcCtrl_ProcessStarted(object sender, EventArgs e)
        {
            lock (accessLock)
            {
                running = true;
                stopping = false;

                DispatchUtil.Dispatch(() =>
                {
                    LibrarySyncCommandViewModel viewModel = lazyViewModel.Value;

                    viewModel.Text = STOP_TEXT;
                    viewModel.CanExecuteCommand = true;
                });
            }
        }

        private void fileSyncProcCtrl_ProcessCompleted(object sender, EventArgs e)
        {
            lock (accessLock)
            {
                running = false;
                stopping = false;

                DispatchUtil.Dispatch(() =>
                {
                    LibrarySyncCommandViewModel viewModel = lazyViewModel.Value;

                    viewModel.Text = SYNC_TEXT;
                    viewModel.CanExecuteCommand = true;
                });
            }
        }

        /// <summary>
        /// Handled the same way as completion. The search view model controller also listens to
        /// ProcessAborted and shows the error text.
        /// </summary>
        private void fileSyncProcCtrl_ProcessAborted(object sender, ProcessAbortedEventArgs e)
        {
            lock (accessLock)
            {
                running = false;
                stopping = false;

                DispatchUtil.Dispatch(() =>
                {
                    LibrarySyncCommandViewModel viewModel = lazyViewModel.Value;

                    viewModel.Text = SYNC_TEXT;
                    viewModel.CanExecuteCommand = true;
                });
            }
        }
    }
}
