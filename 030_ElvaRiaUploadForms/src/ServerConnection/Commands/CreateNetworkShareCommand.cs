using System;
using ElvaRia.Upload.Forms.ServerConnection.ModelControllers;
using ElvaRia.Upload.Forms.ServerConnection.Models;

namespace ElvaRia.Upload.Forms.ServerConnection.Commands
{
    /// <summary>
    /// On the server machine, asks the publisher to share the local folder behind a network path
    /// that was not found (\\server\share\): the binary folder or the local cache folder. Once the
    /// share exists the path is validated again. The parameter is the NetworkPathModel.
    /// </summary>
    internal class CreateNetworkShareCommand : CommandBase
    {
        public CreateNetworkShareCommand(IServiceProvider parentProvider)
            : base(parentProvider)
        {
        }

        public override bool CanExecute(object parameter)
        {
            var model = parameter as NetworkPathModel;
            return model != null && model.LocalServer
                && model.NetworkPathStatus == NetworkPathQueryingStatus.NotFoundDirectory
                && GetLocalDirPath(model) != null && !string.IsNullOrEmpty(model.Path) && model.Path.StartsWith(@"\\");
        }

        public override void Execute(object parameter)
        {
            if (!CanExecute(parameter))
                return;
            var model = (NetworkPathModel)parameter;
            var publisherSettingManager = this.GetService<IPublisherSettingManager>();
            if (publisherSettingManager.RequestCreateNetworkShare(GetLocalDirPath(model), model.Path))
                this.GetService<NetworkAccessModelController>().ValidatePath(model);
        }

        /// <summary>
        /// The local folder the publisher uses for the path's kind; null for the database file or
        /// when the publisher has no such folder.
        /// </summary>
        private string GetLocalDirPath(NetworkPathModel model)
        {
            var publisherSettingManager = this.GetService<IPublisherSettingManager>();
            if (publisherSettingManager == null)
                return null;
            string path = null;
            switch (model.NetworkPathType)
            {
                case NetworkPathTypes.BinaryDirPath:
                    path = publisherSettingManager.GetBinaryDirPath();
                    break;
                case NetworkPathTypes.LocalCacheDirPath:
                    path = publisherSettingManager.GetLocalCacheDirPath();
                    break;
            }
            return string.IsNullOrEmpty(path) ? null : path;
        }
    }
}
