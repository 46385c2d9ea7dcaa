/*
 * WPF command that cancels every download job at once: Execute looks up the VideoDownloadManager
 * through this command's service container and calls CancelAllJobs, ignoring its parameter. The
 * container is layered over the parent provider passed to the constructor, so the manager may be
 * registered anywhere up that chain. CanExecute returns the flag that the constructor sets to
 * true, and Dispose releases the container once.
 */
using System;
using System.ComponentModel.Design;
using System.Windows.Input;
using ElvaRia.LocalCache.Manager.Controllers;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Forms;

namespace ElvaRia.LocalCache.Manager.Commands
{
    internal class CancelDownloadCommand : IDisposable, IServiceProvider, ICommand
    {
        #region fields

        bool disposed;
        /// <summary>
        /// Child container over the parent provider; lookups it cannot satisfy fall through to the
        /// parent.
        /// </summary>
        ServiceContainer services;

        bool _canExecute;

        #endregion


        #region constructors

        public CancelDownloadCommand(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
            _canExecute = true;
        }

        ~CancelDownloadCommand()
        {
            Dispose(false);
        }

        #endregion


        #region methods

        #region IDisposable methods

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Runs only once because of the disposed flag. Exceptions from disposing the container are
        /// swallowed, so a call from the finalizer cannot throw.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    services.Dispose();
                }
                catch { }

                disposed = true;
            }
        }

        #endregion


        #region IServiceProvider methods

        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            return null;
        }

        #endregion


        #region ICommand methods

        bool ICommand.CanExecute(object parameter)
        {
            return _canExecute;
        }

        event EventHandler ICommand.CanExecuteChanged
        {
            add
            {
                canExecuteChangedHandler += value;
            }
            remove
            {
                canExecuteChangedHandler -= value;
            }
        }

        void ICommand.Execute(object parameter)
        {
            // The manager is resolved each time the command runs rather than held in a field, so
            // it must be registered in the provider chain by then.
            VideoDownloadManager manager = this.GetService<VideoDownloadManager>();
            manager.CancelAllJobs();
        }

        private EventHandler canExecuteChangedHandler;
        private void OnCanExecuteChanged(EventArgs e)
        {
            if (canExecuteChangedHandler != null)
            {
                canExecuteChangedHandler(this, e);
            }
        }

        private void RaiseCanExecuteChangedEvent()
        {
            UiInvokeExtensioncs.DispatchWpf(() => this.OnCanExecuteChanged(EventArgs.Empty));
        }

        #endregion

        #endregion
    }
}
