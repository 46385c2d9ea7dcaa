using System;
using System.Windows.Input;

namespace ElvaRia.Upload.Forms.ServerConnection.Commands
{
    /// <summary>
    /// Base of the dialog's commands: a service container chained to the dialog's provider, and
    /// CanExecuteChanged raised on the UI thread. Apply and OK follow the model sync monitor.
    /// </summary>
    internal abstract class CommandBase : BinaryContentDeletion.OperationContextBase, ICommand
    {
        private bool monitorRegistered;

        protected CommandBase(IServiceProvider parentProvider)
            : base(parentProvider)
        {
        }

        public event EventHandler CanExecuteChanged;

        protected void OnCanExecuteChanged()
        {
            var handler = CanExecuteChanged;
            if (handler != null)
                UiInvokeExtensioncs.Dispatch(() => handler(this, EventArgs.Empty));
        }

        public abstract bool CanExecute(object parameter);

        public abstract void Execute(object parameter);

        /// <summary>
        /// CanExecute follows the model sync monitor, so its changes re-evaluate the command.
        /// </summary>
        protected IModelSyncMonitor GetMonitor()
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
        protected void Save(IModelSyncMonitor monitor)
        {
            monitor.Save();
            var publisherSettingManager = this.GetService<IPublisherSettingManager>();
            if (publisherSettingManager != null)
                publisherSettingManager.SignalPublisherConfigurationChanged();
        }
    }
}
