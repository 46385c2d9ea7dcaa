/*
 * Shows the file search activity text and sync failure messages in one view model. The constructor
 * resolves FileSearchProgress and FileSyncProcessController through a ServiceContainer over the
 * parent provider. It subscribes to the progress object's PropertyChanged event and to the
 * controller's ProcessAborted event, and Dispose removes both subscriptions and disposes the
 * container. Both handlers skip their work until GetViewModel has created the view model, then set
 * its Message through DispatchUtil.Dispatch.
 */
using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Linq;
using System.Windows;
using ElvaRia.Upload.Accelerate.Wpf.ViewModels;
using ElvaRia.Upload.Accelerate.UiLogic;
using ElvaRia.Upload.Components.Controller;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Accelerate.Wpf.Helper;

namespace ElvaRia.Upload.Accelerate.Wpf.ViewModelControllers
{
    class LibraryFileSearchViewModelController : IDisposable, IServiceProvider
    {
        private bool disposed;
        private ServiceContainer services;
        private object accessLock;
        private LibraryFileSearchViewModel viewModel;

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
                        FileSearchProgress progressInfo = this.GetService<FileSearchProgress>();
                        progressInfo.PropertyChanged -= new PropertyChangedEventHandler(this.progressInfo_PropertyChanged);

                        FileSyncProcessController fileSyncProcCtrl = this.GetService<FileSyncProcessController>();
                        fileSyncProcCtrl.ProcessAborted -= new EventHandler<ProcessAbortedEventArgs>(this.fileSyncProcCtrl_ProcessAborted);
                    }
                    this.services.Dispose();
                }
                catch { }
                // Set even when unsubscribing or disposing the container threw, so the body never
                // runs twice.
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
        public LibraryFileSearchViewModelController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);

            this.accessLock = new object();

            FileSearchProgress progressInfo = this.GetService<FileSearchProgress>();
            progressInfo.PropertyChanged += new PropertyChangedEventHandler(this.progressInfo_PropertyChanged);

            FileSyncProcessController fileSyncProcCtrl = this.GetService<FileSyncProcessController>();
            fileSyncProcCtrl.ProcessAborted += new EventHandler<ProcessAbortedEventArgs>(this.fileSyncProcCtrl_ProcessAborted);
        }

        ~LibraryFileSearchViewModelController()
        {
            this.Dispose(false);
        }

        /// <summary>
        /// Creates the view model under the lock on the first call. The handlers update this same
        /// instance.
        /// </summary>
        public LibraryViewModel GetViewModel()
        {
            lock (accessLock)
            {
                if (viewModel == null)
                {
                    LibraryFileSearchViewModel viewModel = new LibraryFileSearchViewModel();
                    this.viewModel = viewModel;
                }
            }

            return viewModel;
        }

        private void progressInfo_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            if (viewModel != null)
            {
                DispatchUtil.Dispatch(() =>
                {
                    FileSearchProgress progInfo = (FileSearchProgress)sender;
                    // Only the Activity property is copied. The check runs inside the dispatched
                    // action, so it reads Activity as it is when the action executes.
                    if (e.PropertyName == "Activity")
                    {
                        viewModel.Message = progInfo.Activity;
                    }
                });
            }
        }

        private void fileSyncProcCtrl_ProcessAborted(object sender, ProcessAbortedEventArgs e)
        {
            if (viewModel != null)
            {
                // The message depends on the exception type. A cancellation shows its own message
                // unchanged. An EndpointNotFoundException from WCF is reported as a failure to
                // reach the acceleration service. Anything else is reported as a sync failure. The
                // last two have the exception message appended.
                string msg = null;
                if (e.Exception is OperationCanceledException)
                {
                    msg = e.Exception.Message;
                }
                else if (e.Exception is System.ServiceModel.EndpointNotFoundException)
                {
                    msg = String.Format("Unable to connect to acceleration service in library server {0}", e.Exception.Message);
                }
                else
                {
                    msg = String.Format("Unable to sync file from server. {0}", e.Exception.Message);
                }

                DispatchUtil.Dispatch(() =>
                {
                    viewModel.Message = msg;
                });
            }
        }
    }
}
