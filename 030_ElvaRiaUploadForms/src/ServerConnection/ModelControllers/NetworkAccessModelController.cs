using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Linq;
using ElvaRia.Upload.Forms.ServerConnection.Models;

namespace ElvaRia.Upload.Forms.ServerConnection.ModelControllers
{
    /// <summary>
    /// Keeps one NetworkAccessModel per dialog id with its three network paths (binary folder,
    /// database file, local cache folder) and keeps them current through the INetworkPathQuerier:
    /// paths are retrieved from the server settings, a path typed by the user is validated, and
    /// the query's events set each path's status. On the server machine the paths can be edited
    /// only while remote administration is allowed.
    /// </summary>
    internal class NetworkAccessModelController : BinaryContentDeletion.OperationContextBase, IModelController
    {
        public class Parameter
        {
            public Guid Id { get; set; }
            public bool LocalServer { get; set; }
            public bool RemoteAdminAllowed { get; set; }
        }

        private static readonly NetworkPathTypes[] PathTypes =
        {
            NetworkPathTypes.BinaryDirPath, NetworkPathTypes.DatabaseFilePath, NetworkPathTypes.LocalCacheDirPath
        };

        private Dictionary<Guid, NetworkAccessModel> models;
        private bool querierRegistered;

        public NetworkAccessModelController(IServiceProvider parentProvider)
            : base(parentProvider)
        {
            models = new Dictionary<Guid, NetworkAccessModel>();
        }

        /// <summary>
        /// Get-or-create by Id. The new model and its paths are registered with the model sync
        /// monitor.
        /// </summary>
        public ModelBase CreateModel(object parameter)
        {
            var para = (Parameter)parameter;
            NetworkAccessModel model;
            lock (models)
            {
                if (models.TryGetValue(para.Id, out model))
                    return model;
                model = new NetworkAccessModel
                {
                    Id = para.Id,
                    LocalServer = para.LocalServer,
                    RemoteAdminAllowed = para.RemoteAdminAllowed,
                    Synchronized = true
                };
                model.NetworkPathsModel.NetworkPathsEnabled = !para.LocalServer || para.RemoteAdminAllowed;
                foreach (var type in PathTypes)
                {
                    model.NetworkPathsModel.NetworkPathModels.Add(new NetworkPathModel
                    {
                        NetworkPathType = type,
                        LocalServer = para.LocalServer,
                        NetworkAccessModel = model,
                        Path = string.Empty,
                        Synchronized = true
                    });
                }
                models.Add(para.Id, model);
            }
            RegisterQuerier();
            var monitor = this.GetService<IModelSyncMonitor>();
            model.PropertyChanged += model_PropertyChanged;
            if (monitor != null)
                monitor.Register(model);
            foreach (var pathModel in model.NetworkPathsModel.NetworkPathModels)
            {
                pathModel.PropertyChanged += pathModel_PropertyChanged;
                if (monitor != null)
                    monitor.Register(pathModel);
            }
            return model;
        }

        public ModelBase GetModel(object parameter)
        {
            var para = (Parameter)parameter;
            NetworkAccessModel model;
            lock (models)
                return models.TryGetValue(para.Id, out model) ? model : null;
        }

        public void RemoveModel(object parameter)
        {
            var para = (Parameter)parameter;
            lock (models)
            {
                NetworkAccessModel model;
                if (!models.TryGetValue(para.Id, out model))
                    return;
                model.PropertyChanged -= model_PropertyChanged;
                foreach (var pathModel in model.NetworkPathsModel.NetworkPathModels)
                    pathModel.PropertyChanged -= pathModel_PropertyChanged;
                models.Remove(para.Id);
            }
        }

        /// <summary>
        /// Retrieves the paths of the access model that shares the server model's Id; on the server
        /// machine without remote administration the paths are reset instead.
        /// </summary>
        public void RetrievePaths(ServerStatusModel serverStatusModel)
        {
            var model = (NetworkAccessModel)GetModel(new Parameter { Id = serverStatusModel.Id });
            if (model == null)
                return;
            var command = model.LocalServer && !model.RemoteAdminAllowed ? NetworkPathQueryParameter.Commands.Reset
                                                                         : NetworkPathQueryParameter.Commands.Retrieve;
            foreach (var pathModel in model.NetworkPathsModel.NetworkPathModels.ToArray())
                BeginQuery(pathModel, command, null);
        }

        /// <summary>
        /// Checks the path the model holds (existence and access rights).
        /// </summary>
        public void ValidatePath(NetworkPathModel pathModel)
        {
            BeginQuery(pathModel, NetworkPathQueryParameter.Commands.Validate, pathModel.Path);
        }

        private void BeginQuery(NetworkPathModel pathModel, NetworkPathQueryParameter.Commands command, string path)
        {
            var serverStatusModelController = this.GetService<ServerStatusModelController>();
            var serverStatusModel = serverStatusModelController == null ? null
                : (ServerStatusModel)serverStatusModelController.GetModel(new ServerStatusModelController.Parameter { Id = pathModel.NetworkAccessModel.Id });
            this.GetService<INetworkPathQuerier>().BeginQuery(new NetworkPathQueryParameter
            {
                Command = command,
                NetworkPathModel = pathModel,
                Path = path,
                ServerStatusModel = serverStatusModel ?? new ServerStatusModel { LocalServer = pathModel.LocalServer }
            });
        }

        private void RegisterQuerier()
        {
            if (querierRegistered)
                return;
            var querier = this.GetService<INetworkPathQuerier>();
            if (querier == null)
                return;
            querier.ProcessStarted += querier_ProcessStarted;
            querier.ProcessCompleted += querier_ProcessCompleted;
            querier.ProcessAborted += querier_ProcessAborted;
            querierRegistered = true;
        }

        private void querier_ProcessStarted(object sender, NetworkPathQueryEventArgs e)
        {
            var para = e.Parameter;
            switch (para.Command)
            {
                case NetworkPathQueryParameter.Commands.Retrieve:
                    para.NetworkPathModel.NetworkPathStatus = NetworkPathQueryingStatus.Searching;
                    break;
                case NetworkPathQueryParameter.Commands.Validate:
                    para.NetworkPathModel.NetworkPathStatus = NetworkPathQueryingStatus.Validating;
                    break;
            }
        }

        /// <summary>
        /// A retrieved path replaces the model's path; on the server machine it is then validated,
        /// and a default path (none stored yet) is marked unsaved so Save writes it.
        /// </summary>
        private void querier_ProcessCompleted(object sender, NetworkPathQueryEventArgs e)
        {
            var pathModel = e.Parameter.NetworkPathModel;
            var result = e.Result;
            pathModel.Error = result.Error;
            if (e.Parameter.Command != NetworkPathQueryParameter.Commands.Validate)
            {
                pathModel.UseDefaultPath = result.UseDefaultPath;
                pathModel.Path = result.Path ?? string.Empty;
            }
            pathModel.NetworkPathStatus = result.Status;
            if (e.Parameter.Command == NetworkPathQueryParameter.Commands.Retrieve && pathModel.LocalServer
                && result.Status == NetworkPathQueryingStatus.Found)
            {
                if (result.UseDefaultPath)
                    pathModel.Synchronized = false;
                ValidatePath(pathModel);
            }
        }

        private void querier_ProcessAborted(object sender, NetworkPathQueryEventArgs e)
        {
            var pathModel = e.Parameter.NetworkPathModel;
            var result = e.Result;
            pathModel.Error = result == null ? null : result.Error;
            pathModel.NetworkPathStatus = result == null ? NetworkPathQueryingStatus.ErrorOccurred : result.Status;
        }

        /// <summary>
        /// On the server machine the paths follow the remote-admin flag: allowing it enables and
        /// retrieves them, withdrawing it disables and resets them.
        /// </summary>
        private void model_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            var model = (NetworkAccessModel)sender;
            if (e.PropertyName != "RemoteAdminAllowed" || !model.LocalServer)
                return;
            model.NetworkPathsModel.NetworkPathsEnabled = model.RemoteAdminAllowed;
            var serverStatusModelController = this.GetService<ServerStatusModelController>();
            var serverStatusModel = serverStatusModelController == null ? null
                : (ServerStatusModel)serverStatusModelController.GetModel(new ServerStatusModelController.Parameter { Id = model.Id });
            RetrievePaths(serverStatusModel ?? new ServerStatusModel { Id = model.Id, LocalServer = true });
        }

        /// <summary>
        /// A path the user changed (no longer synchronized) is validated.
        /// </summary>
        private void pathModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            var pathModel = (NetworkPathModel)sender;
            if (e.PropertyName == "Path" && !pathModel.Synchronized)
                ValidatePath(pathModel);
        }
    }
}
