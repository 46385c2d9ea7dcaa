/*
 * Builds one server-status view model for each ServerStatusModel and caches it. The view model has
 * a refresh button bound to the caller's command and two status lines. The online line comes from
 * the model's ServerStatus; the ping line comes from its ServerPingStatusModel.ProcessStatus. Each
 * line pairs a message with an integer code: 1 for Successful, SearchingHost or Running, and 0 for
 * every other status. Register subscribes to the model and to its ping-status model, and maps the
 * ping model back to its owner. Later address, name, status and ProcessStatus changes then
 * recompute the affected lines.
 */
#region

using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.Windows.Input;
using ElvaRia.Upload.Forms.ServerConnection.Models;
using ElvaRia.Upload.Forms.ServerConnection.Resources;
using ElvaRia.Upload.Forms.ServerConnection.ViewModels;
using ElvaRia.Upload.Forms.ViewModels;
using ServiceContainer = System.ComponentModel.Design.ServiceContainer;
using ServiceProvider = System.IServiceProvider;

#endregion

namespace ElvaRia.Upload.Forms.ServerConnection.ViewModelControllers {
    /// <summary>
    /// Each registered model owns one entry in viewModels and one in models, the latter keyed by
    /// the ping-status model it had at registration.
    /// </summary>
    internal class ServerStatusViewViewModelController : IDisposable, ServiceProvider, IViewModelController {
        private bool disposed;
        private ServiceContainer services;
        /// <summary>
        /// Reverse lookup from a ping-status model to its owning ServerStatusModel. It lets a
        /// ProcessStatus change find the view model to update.
        /// </summary>
        private Dictionary<ServerPingStatusModel, ServerStatusModel> models;
        private Dictionary<ServerStatusModel, ServerStatusViewViewModel> viewModels;

        #region IDisposable

        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion

        #region IServiceProvider

        /// <summary>
        /// The container falls back to the constructor's parent provider for services it does not
        /// hold itself.
        /// </summary>
        object ServiceProvider.GetService(Type serviceType) => services?.GetService(serviceType);

        #endregion

        #region IViewModelController

        /// <summary>
        /// RefreshCommand is read only when the view model is first built; later calls for the same
        /// model get the cached view model with the original command.
        /// </summary>
        ViewModelBase IViewModelController.CreateViewModel(object parameter) {
            Parameter para = (Parameter) parameter;
            ServerStatusViewViewModel viewModel = GetViewModel(para);
            if (viewModel == null) {
                viewModel = CreateViewModel(para);
                Register(para, viewModel);
            }
            return viewModel;
        }

        ViewModelBase IViewModelController.GetViewModel(object parameter) {
            Parameter para = (Parameter) parameter;
            return GetViewModel(para);
        }

        /// <summary>
        /// Removing a model that was never registered does nothing.
        /// </summary>
        void IViewModelController.RemoveViewModel(object parameter) {
            Parameter para = (Parameter) parameter;
            if (GetViewModel(para) != null)
                Unregister(para);
        }

        #endregion

        public class Parameter {
            public ICommand RefreshCommand { get; set; }
            public ServerStatusModel ServerStatusModel { get; set; }
        }

        public ServerStatusViewViewModelController(ServiceProvider parentProvider) {
            services = new ServiceContainer(parentProvider);
            viewModels = new Dictionary<ServerStatusModel, ServerStatusViewViewModel>();
            models = new Dictionary<ServerPingStatusModel, ServerStatusModel>();
        }

        ~ServerStatusViewViewModelController() => Dispose(false);

        /// <summary>
        /// The disposing flag is not consulted. The disposed guard makes cleanup run once, and a
        /// container exception is swallowed so the flag is still set.
        /// </summary>
        protected virtual void Dispose(bool disposing) {
            if (!disposed) {
                try {
                    services.Dispose();
                }
                catch {
                    // ignored
                }

                disposed = true;
            }
        }

        /// <summary>
        /// Unknown and Failed share the not-available text. The texts are returned as stored, with
        /// no formatting. Statuses without a case, such as NameEmpty or AddressEmpty, yield null.
        /// </summary>
        private string GetServerOnlineStatusMessage(ServerStatusModel model) {
            string message = null;
            ServerStatusQueryingStatus serverStatus = model.ServerStatus;
            switch (serverStatus) {
                case ServerStatusQueryingStatus.Unknown:
                    message = ServerOnlineText.NotAvailablePattern;
                    break;

                case ServerStatusQueryingStatus.SearchingHost:
                    message = ServerOnlineText.SearchingHost;
                    break;

                case ServerStatusQueryingStatus.Running:
                    message = ServerOnlineText.ConnectingPattern;
                    break;

                case ServerStatusQueryingStatus.Failed:
                    message = ServerOnlineText.NotAvailablePattern;
                    break;

                case ServerStatusQueryingStatus.HostNotFound:
                    message = ServerOnlineText.HostNotFound;
                    break;

                case ServerStatusQueryingStatus.InvalidServerAddress:
                    message = ServerOnlineText.InvalidServerAddressPattern;
                    break;

                case ServerStatusQueryingStatus.InvalidServerName:
                    message = ServerOnlineText.InvalidServerNamePattern;
                    break;

                case ServerStatusQueryingStatus.Successful:
                    message = ServerOnlineText.AvailablePattern;
                    break;
            }
            return message;
        }

        /// <summary>
        /// Failed, Unknown, HostNotFound and the invalid-input statuses all map to 0. Only an
        /// available or in-progress query maps to 1.
        /// </summary>
        private int GetServerOnlineStatusCode(ServerStatusModel model) {
            int statusCode = 0;
            ServerStatusQueryingStatus serverStatus = model.ServerStatus;
            switch (serverStatus) {
                case ServerStatusQueryingStatus.Successful:
                case ServerStatusQueryingStatus.SearchingHost:
                case ServerStatusQueryingStatus.Running:
                    statusCode = 1;
                    break;
            }
            return statusCode;
        }

        private string GetServerPingStatusMessage(ServerStatusModel model) {
            ServerPingStatusModel serverPingStatusModel = model.ServerPingStatusModel;
            string message = null;
            string address = model.ServerAddress;
            string name = model.ServerName;
            switch (serverPingStatusModel.ProcessStatus) {
                case ServerStatusQueryingStatus.Unknown:
                    message = string.Format(ServerPingText.UnknownPattern, address);
                    break;

                case ServerStatusQueryingStatus.NameEmpty:
                    message = ServerPingText.HostNameEmpty;
                    break;

                case ServerStatusQueryingStatus.AddressEmpty:
                    message = ServerPingText.HostAddressEmpty;
                    break;

                case ServerStatusQueryingStatus.SearchingHost:
                    message = string.Format(ServerPingText.SearchingHost, name);
                    break;

                case ServerStatusQueryingStatus.Running:
                    message = string.Format(ServerPingText.OperatingPattern, address);
                    break;

                case ServerStatusQueryingStatus.Failed:
                    message = string.Format(ServerPingText.NotAvailablePattern, address);
                    break;

                case ServerStatusQueryingStatus.HostNotFound:
                    message = string.Format(ServerPingText.HostNotFound, name);
                    break;

                case ServerStatusQueryingStatus.InvalidServerAddress:
                    message = string.Format(ServerPingText.InvalidServerAddress, name);
                    break;

                case ServerStatusQueryingStatus.InvalidServerName:
                    message = string.Format(ServerPingText.InvalidServerName, name);
                    break;

                case ServerStatusQueryingStatus.Successful:
                    message = string.Format(ServerPingText.AvailablePattern, address);
                    break;
            }
            return message;
        }

        /// <summary>
        /// Uses the same 1/0 rule as GetServerOnlineStatusCode, but reads the ping model's
        /// ProcessStatus.
        /// </summary>
        private int GetServerPingStatusCode(ServerStatusModel model) {
            ServerPingStatusModel serverPingStatusModel = model.ServerPingStatusModel;
            int statusCode = 0;
            switch (serverPingStatusModel.ProcessStatus) {
                case ServerStatusQueryingStatus.Successful:
                case ServerStatusQueryingStatus.SearchingHost:
                case ServerStatusQueryingStatus.Running:
                    statusCode = 1;
                    break;
            }
            return statusCode;
        }

        /// <summary>
        /// The model itself is the command parameter, so one shared refresh command can tell which
        /// server it was invoked for. Both lines are filled from the model's current state at
        /// creation.
        /// </summary>
        private ServerStatusViewViewModel CreateViewModel(Parameter para) {
            string refreshCommandText = TextStrings.RefreshServerStatusCommandText;
            string title = TextStrings.ServerStatusSectionTitle;

            ServerStatusModel serverStatusModel = para.ServerStatusModel;

            ICommand command = para.RefreshCommand;
            object commandParameter = serverStatusModel;
            ButtonViewModel refreshCommandViewViewModel =
                new ButtonViewModel {
                    Command = command,
                    CommandParameter = commandParameter,
                    Text = refreshCommandText
                };

            ServerStatusMessageViewViewModel serverOnlineStatusViewViewModel =
                new ServerStatusMessageViewViewModel {
                    Message = GetServerOnlineStatusMessage(serverStatusModel),
                    StatusCode = GetServerOnlineStatusCode(serverStatusModel)
                };

            ServerStatusMessageViewViewModel serverPingStatusViewViewModel =
                new ServerStatusMessageViewViewModel {
                    Message = GetServerPingStatusMessage(serverStatusModel),
                    StatusCode = GetServerPingStatusCode(serverStatusModel)
                };

            ServerStatusViewViewModel viewModel = new ServerStatusViewViewModel {
                RefreshCommandViewViewModel = refreshCommandViewViewModel,
                ServerOnlineStatusViewViewModel = serverOnlineStatusViewViewModel,
                ServerPingStatusViewViewModel = serverPingStatusViewViewModel,
                Title = title
            };

            return viewModel;
        }

        /// <summary>
        /// A null model makes ContainsKey throw; an unregistered model returns null.
        /// </summary>
        private ServerStatusViewViewModel GetViewModel(Parameter para) {
            ServerStatusModel model = para.ServerStatusModel;
            Dictionary<ServerStatusModel, ServerStatusViewViewModel> dict = viewModels;
            if (dict.ContainsKey(model))
                return dict[model];
            return null;
        }

        /// <summary>
        /// If two ServerStatusModels share one ping-status model, the second mDict.Add throws.
        /// </summary>
        private void Register(Parameter para, ServerStatusViewViewModel viewModel) {
            Dictionary<ServerStatusModel, ServerStatusViewViewModel> vDict = viewModels;
            Dictionary<ServerPingStatusModel, ServerStatusModel> mDict = models;
            ServerStatusModel model = para.ServerStatusModel;
            vDict.Add(model, viewModel);
            model.PropertyChanged += model_PropertyChanged;

            ServerPingStatusModel serverPingStatusModel = model.ServerPingStatusModel;
            mDict.Add(serverPingStatusModel, model);
            serverPingStatusModel.PropertyChanged += serverPingStatusModel_PropertyChanged;
        }

        /// <summary>
        /// Reads model.ServerPingStatusModel again rather than the stored key, so that reference
        /// must be the same instance registered earlier for the handler and entry to be removed.
        /// </summary>
        private void Unregister(Parameter para) {
            Dictionary<ServerStatusModel, ServerStatusViewViewModel> vDict = viewModels;
            Dictionary<ServerPingStatusModel, ServerStatusModel> mDict = models;
            ServerStatusModel model = para.ServerStatusModel;
            model.PropertyChanged -= model_PropertyChanged;
            vDict.Remove(model);

            ServerPingStatusModel serverPingStatusModel = model.ServerPingStatusModel;
            serverPingStatusModel.PropertyChanged -= serverPingStatusModel_PropertyChanged;
            mDict.Remove(serverPingStatusModel);
        }

        /// <summary>
        /// The ping message embeds the address for several statuses, so an address change rebuilds
        /// both lines even though the statuses themselves may be unchanged.
        /// </summary>
        private void UpdateAfterModelAddress(ServerStatusModel model) {
            ServerStatusViewViewModel viewModel = viewModels[model];

            viewModel.ServerPingStatusViewViewModel.Message = GetServerPingStatusMessage(model);
            viewModel.ServerPingStatusViewViewModel.StatusCode = GetServerPingStatusCode(model);

            viewModel.ServerOnlineStatusViewViewModel.Message = GetServerOnlineStatusMessage(model);
            viewModel.ServerOnlineStatusViewViewModel.StatusCode = GetServerOnlineStatusCode(model);
        }

        /// <summary>
        /// The ping message embeds the name for several statuses, so both lines are rebuilt here as
        /// well.
        /// </summary>
        private void UpdateAfterModelName(ServerStatusModel model) {
            ServerStatusViewViewModel viewModel = viewModels[model];

            viewModel.ServerPingStatusViewViewModel.Message = GetServerPingStatusMessage(model);
            viewModel.ServerPingStatusViewViewModel.StatusCode = GetServerPingStatusCode(model);

            viewModel.ServerOnlineStatusViewViewModel.Message = GetServerOnlineStatusMessage(model);
            viewModel.ServerOnlineStatusViewViewModel.StatusCode = GetServerOnlineStatusCode(model);
        }

        /// <summary>
        /// ServerStatus feeds only the online line; the ping line depends on ProcessStatus and is
        /// left alone.
        /// </summary>
        private void UpdateAfterModelStatus(ServerStatusModel model) {
            ServerStatusViewViewModel viewModel = viewModels[model];

            viewModel.ServerOnlineStatusViewViewModel.StatusCode = GetServerOnlineStatusCode(model);
            viewModel.ServerOnlineStatusViewViewModel.Message = GetServerOnlineStatusMessage(model);
        }

        /// <summary>
        /// Two lookups, ping model to owner and owner to view model, both assume the pair is still
        /// registered; a missing key throws.
        /// </summary>
        private void UpdateAfterPingStatusProcessStatus(ServerPingStatusModel serverPingStatusModel) {
            Dictionary<ServerPingStatusModel, ServerStatusModel> mDict = models;
            ServerStatusModel model = mDict[serverPingStatusModel];

            Dictionary<ServerStatusModel, ServerStatusViewViewModel> vDict = viewModels;
            ServerStatusViewViewModel viewModel = vDict[model];

            viewModel.ServerPingStatusViewViewModel.Message = GetServerPingStatusMessage(model);
            viewModel.ServerPingStatusViewViewModel.StatusCode = GetServerPingStatusCode(model);
        }

        /// <summary>
        /// Property names are matched as literal strings; changes to any other model property are
        /// ignored.
        /// </summary>
        private void model_PropertyChanged(object sender, PropertyChangedEventArgs e) {
            ServerStatusModel model = (ServerStatusModel) sender;
            string propertyName = e.PropertyName;
            switch (propertyName) {
                case "ServerAddress":
                    UpdateAfterModelAddress(model);
                    break;

                case "ServerName":
                    UpdateAfterModelName(model);
                    break;

                case "ServerStatus":
                    UpdateAfterModelStatus(model);
                    break;
            }
        }

        /// <summary>
        /// Only ProcessStatus changes on a subscribed ping-status model trigger an update.
        /// </summary>
        private void serverPingStatusModel_PropertyChanged(object sender, PropertyChangedEventArgs e) {
            ServerPingStatusModel serverPingStatusModel = (ServerPingStatusModel) sender;
            string propertyName = e.PropertyName;
            switch (propertyName) {
                case "ProcessStatus":
                    UpdateAfterPingStatusProcessStatus(serverPingStatusModel);
                    break;
            }
        }
    }
}
