using System;
using System.ComponentModel.Design;
using System.Windows.Input;
using ElvaRia.Upload.Forms.ServerConnection.ModelControllers;
using ElvaRia.Upload.Forms.ServerConnection.Models;
using ElvaRia.Upload.Forms.ServerConnection.Controllers;

namespace ElvaRia.Upload.Forms.ServerConnection.Commands
{
    /// <summary>
    /// Checks the server again (ping and connect) and retrieves its network paths; on the server
    /// machine the paths are retrieved at once, a remote server's once it answers. The parameter is
    /// the ServerStatusModel, or null for the dialog's own one.
    /// </summary>
    internal class RefreshCommand : IDisposable, IServiceProvider, ICommand
    {
        private bool disposed;
        private ServiceContainer services;
        private EventHandler canExecuteChangedHandler;

        public RefreshCommand(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
        }

        ~RefreshCommand()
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

        public bool CanExecute(object parameter)
        {
            return true;
        }

        public void Execute(object parameter)
        {
            var serverStatusModelController = this.GetService<ServerStatusModelController>();
            var model = parameter as ServerStatusModel
                ?? (ServerStatusModel)serverStatusModelController.GetModel(new ServerStatusModelController.Parameter { Id = BasicServiceProvider.ServiceGuid });
            if (model == null)
                return;
            if (model.LocalServer)
                this.GetService<NetworkAccessModelController>().RetrievePaths(model);
            serverStatusModelController.Refresh(model);
        }
    }
}
