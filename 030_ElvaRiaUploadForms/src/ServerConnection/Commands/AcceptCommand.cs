using System;
using System.ComponentModel.Design;
using System.Windows.Input;

namespace ElvaRia.Upload.Forms.ServerConnection.Commands
{
    /// <summary>
    /// OK of the dialog: once the checks have finished, saves what changed (if every model is
    /// valid) and closes the dialog.
    /// </summary>
    internal class AcceptCommand : IDisposable, IServiceProvider, ICommand
    {
        private bool disposed;
        private ServiceContainer services;
        private EventHandler canExecuteChangedHandler;
        private Action closeAction;
        private bool monitorRegistered;

        public AcceptCommand(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
        }

        ~AcceptCommand()
        {
            Dispose(false);
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    services.Dispose();
                }
                catch
                {
                }
                disposed = true;
            }
        }

        object IServiceProvider.GetService(Type serviceType)
        {
            return services != null ? services.GetService(serviceType) : null;
        }

        public event EventHandler CanExecuteChanged
        {
            add { canExecuteChangedHandler += value; }
            remove { canExecuteChangedHandler -= value; }
        }

        protected void OnCanExecuteChanged()
        {
            var handler = canExecuteChangedHandler;
            if (handler != null)
                UiInvokeExtensioncs.Dispatch(() => handler(this, EventArgs.Empty));
        }

        /// <summary>
        /// The action that closes the dialog once the command has run.
        /// </summary>
        public void RegisterCloseAction(Action action)
        {
            closeAction = action;
        }

        /// <summary>
        /// CanExecute follows the model sync monitor, so its changes re-evaluate the command.
        /// </summary>
        private IModelSyncMonitor GetMonitor()
        {
            var monitor = this.GetService<IModelSyncMonitor>();
            if (monitor != null && !monitorRegistered)
            {
                monitor.ModelSynchronizationStatusChanged += (s, e) => OnCanExecuteChanged();
                monitorRegistered = true;
            }
            return monitor;
        }

        /// <summary>
        /// Writes the changed settings and tells the publisher its configuration changed.
        /// </summary>
        private void Save(IModelSyncMonitor monitor)
        {
            monitor.Save();
            var publisherSettingManager = this.GetService<IPublisherSettingManager>();
            if (publisherSettingManager != null)
                publisherSettingManager.SignalPublisherConfigurationChanged();
        }

        /// <summary>
        /// Runs when no check is running and there is either nothing to save or everything to save
        /// is valid.
        /// </summary>
        public bool CanExecute(object parameter)
        {
            var monitor = GetMonitor();
            if (monitor == null)
                return true;
            return monitor.DoOperationsFinish() && (monitor.AreModelsSynchronized() || monitor.AreModelsReady());
        }

        public void Execute(object parameter)
        {
            if (!CanExecute(parameter))
                return;
            var monitor = GetMonitor();
            if (monitor != null && !monitor.AreModelsSynchronized())
                Save(monitor);
            if (closeAction != null)
                closeAction();
        }
    }
}
