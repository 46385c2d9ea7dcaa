using System;
using System.Collections.Generic;
using System.ComponentModel;
using ElvaRia.Upload.Forms.ServerConnection.Controllers;
using ElvaRia.Upload.Forms.ServerConnection.Models;

namespace ElvaRia.Upload.Forms.ServerConnection.ModelControllers
{
    /// <summary>
    /// Keeps one ServerStatusModel per dialog id and its status current: a changed name or address
    /// is checked for format (InvalidServerName, InvalidServerAddress) and then queried through the
    /// IServerStatusQuerier; the query's events set ServerStatus and the ping status. Once a remote
    /// server answers, its network paths are retrieved.
    /// </summary>
    internal class ServerStatusModelController : BinaryContentDeletion.OperationContextBase, IModelController
    {
        public class Parameter
        {
            public Guid Id { get; set; }
            public bool LocalServer { get; set; }
            public string ServerAddress { get; set; }
            public string ServerName { get; set; }
        }

        private Dictionary<Guid, ServerStatusModel> models;
        private bool querierRegistered;

        public ServerStatusModelController(IServiceProvider parentProvider)
            : base(parentProvider)
        {
            models = new Dictionary<Guid, ServerStatusModel>();
        }

        /// <summary>
        /// Get-or-create by Id; a new model is registered with the model sync monitor.
        /// </summary>
        public ModelBase CreateModel(object parameter)
        {
            var para = (Parameter)parameter;
            ServerStatusModel model;
            lock (models)
            {
                if (models.TryGetValue(para.Id, out model))
                    return model;
                model = new ServerStatusModel
                {
                    Id = para.Id,
                    LocalServer = para.LocalServer,
                    ServerAddress = para.ServerAddress,
                    ServerName = para.ServerName,
                    Synchronized = true
                };
                models.Add(para.Id, model);
            }
            RegisterQuerier();
            model.PropertyChanged += model_PropertyChanged;
            var monitor = this.GetService<IModelSyncMonitor>();
            if (monitor != null)
                monitor.Register(model);
            return model;
        }

        public ModelBase GetModel(object parameter)
        {
            var para = (Parameter)parameter;
            ServerStatusModel model;
            lock (models)
                return models.TryGetValue(para.Id, out model) ? model : null;
        }

        public void RemoveModel(object parameter)
        {
            var para = (Parameter)parameter;
            lock (models)
            {
                ServerStatusModel model;
                if (!models.TryGetValue(para.Id, out model))
                    return;
                model.PropertyChanged -= model_PropertyChanged;
                models.Remove(para.Id);
            }
        }

        /// <summary>
        /// Checks the server again. An address that is not an IPv4 address gives
        /// InvalidServerAddress, a malformed name (without an address) InvalidServerName, neither
        /// given AddressEmpty; otherwise the query starts (SearchingHost while a name is resolved,
        /// Running while an address is tried).
        /// </summary>
        public void Refresh(ServerStatusModel model)
        {
            string address = model.ServerAddress;
            string name = model.ServerName;
            ServerStatusQueryingStatus status;
            if (!string.IsNullOrEmpty(address) && !DataUtil.IsServerAddressValid(address))
                status = ServerStatusQueryingStatus.InvalidServerAddress;
            else if (string.IsNullOrEmpty(address) && !string.IsNullOrEmpty(name) && !DataUtil.IsServerNameValid(name))
                status = ServerStatusQueryingStatus.InvalidServerName;
            else if (string.IsNullOrEmpty(address) && string.IsNullOrEmpty(name))
                status = ServerStatusQueryingStatus.AddressEmpty;
            else
            {
                SetStatus(model, string.IsNullOrEmpty(address) ? ServerStatusQueryingStatus.SearchingHost : ServerStatusQueryingStatus.Running);
                this.GetService<IServerStatusQuerier>().BeginQuery(new ServerStatusQueryParameter
                {
                    ServerAddress = address,
                    ServerName = string.IsNullOrEmpty(address) ? name : null
                });
                return;
            }
            SetStatus(model, status);
        }

        private static void SetStatus(ServerStatusModel model, ServerStatusQueryingStatus status)
        {
            model.ServerStatus = status;
            model.ServerPingStatusModel.ProcessStatus = status;
        }

        private void RegisterQuerier()
        {
            if (querierRegistered)
                return;
            var querier = this.GetService<IServerStatusQuerier>();
            if (querier == null)
                return;
            querier.ProcessCompleted += querier_ProcessCompleted;
            querier.ProcessAborted += querier_ProcessAborted;
            querierRegistered = true;
        }

        /// <summary>
        /// The models whose server the query was about: same address, or same name when asked by
        /// name.
        /// </summary>
        private IEnumerable<ServerStatusModel> GetQueriedModels(ServerStatusQueryParameter para)
        {
            var list = new List<ServerStatusModel>();
            lock (models)
            {
                foreach (var model in models.Values)
                {
                    if (!string.IsNullOrEmpty(para.ServerAddress) ? model.ServerAddress == para.ServerAddress
                                                                  : string.IsNullOrEmpty(model.ServerAddress) && model.ServerName == para.ServerName)
                        list.Add(model);
                }
            }
            return list;
        }

        /// <summary>
        /// Completed means an address was found: the server is Successful when it accepted a
        /// connection, Failed otherwise; the ping status follows the ping. A server found by name
        /// gets its address filled in.
        /// </summary>
        private void querier_ProcessCompleted(object sender, ServerStatusQueryEventArgs e)
        {
            var result = e.Result;
            foreach (var model in GetQueriedModels(e.Parameter))
            {
                if (string.IsNullOrEmpty(model.ServerAddress) && !string.IsNullOrEmpty(result.ServerAddress))
                {
                    model.RaisingEvent = false;
                    model.ServerAddress = result.ServerAddress;
                    model.RaisingEvent = true;
                }
                model.ServerPingStatusModel.ProcessStatus = result.PingSuccessful ? ServerStatusQueryingStatus.Successful : ServerStatusQueryingStatus.Failed;
                model.ServerStatus = result.ConnectSuccessful ? ServerStatusQueryingStatus.Successful : ServerStatusQueryingStatus.Failed;
                if (model.ServerStatus == ServerStatusQueryingStatus.Successful && !model.LocalServer)
                {
                    var networkAccessModelController = this.GetService<NetworkAccessModelController>();
                    if (networkAccessModelController != null)
                        networkAccessModelController.RetrievePaths(model);
                }
            }
        }

        /// <summary>
        /// A server asked for by name whose address could not be found gives HostNotFound, any
        /// other failure Failed.
        /// </summary>
        private void querier_ProcessAborted(object sender, ServerStatusQueryEventArgs e)
        {
            var result = e.Result;
            bool hostNotFound = !string.IsNullOrEmpty(e.Parameter.ServerName) && (result == null || string.IsNullOrEmpty(result.ServerAddress));
            foreach (var model in GetQueriedModels(e.Parameter))
                SetStatus(model, hostNotFound ? ServerStatusQueryingStatus.HostNotFound : ServerStatusQueryingStatus.Failed);
        }

        private void model_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            var model = (ServerStatusModel)sender;
            switch (e.PropertyName)
            {
                case "ServerAddress":
                case "ServerName":
                    Refresh(model);
                    break;
            }
        }
    }
}
