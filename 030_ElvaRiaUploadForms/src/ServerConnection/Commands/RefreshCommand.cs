using System;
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
    internal class RefreshCommand : CommandBase
    {
        public RefreshCommand(IServiceProvider parentProvider)
            : base(parentProvider)
        {
        }

        public override bool CanExecute(object parameter)
        {
            return true;
        }

        public override void Execute(object parameter)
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
