using System;
using System.ComponentModel.Design;
using System.Windows.Input;

namespace ElvaRia.Upload.Forms.ServerConnection.Commands
{
    /// <summary>
    /// Apply of the dialog: saves what changed, when every model is ready (valid and unsaved).
    /// </summary>
    internal class ApplyCommand : IDisposable, IServiceProvider, ICommand
    {
        private bool disposed;
        private ServiceContainer services;
        private EventHandler canExecuteChangedHandler;
        private bool monitorRegistered;

        public ApplyCommand(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
        }

        ~ApplyCommand()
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

        public bool CanExecute(object parameter)
        {
            var monitor = GetMonitor();
            return monitor != null && monitor.AreModelsReady();
        }

        public void Execute(object parameter)
        {
            if (!CanExecute(parameter))
                return;
            Save(GetMonitor());
        }
    }
}
