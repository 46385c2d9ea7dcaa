using System;
using System.ComponentModel.Design;
using System.Windows.Input;

namespace ElvaRia.Upload.Forms.ServerConnection.Commands
{
    /// <summary>
    /// Cancel of the dialog: closes it without saving.
    /// </summary>
    internal class CancelCommand : IDisposable, IServiceProvider, ICommand
    {
        private bool disposed;
        private ServiceContainer services;
        private EventHandler canExecuteChangedHandler;
        private Action closeAction;

        public CancelCommand(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
        }

        ~CancelCommand()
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
        /// The action that closes the dialog.
        /// </summary>
        public void RegisterCloseAction(Action action)
        {
            closeAction = action;
        }

        public bool CanExecute(object parameter)
        {
            return true;
        }

        public void Execute(object parameter)
        {
            if (closeAction != null)
                closeAction();
        }
    }
}
