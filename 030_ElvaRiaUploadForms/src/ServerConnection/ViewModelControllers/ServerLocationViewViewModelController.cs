/*
 * Builds one server-location view model for each ServerStatusModel, caches it, and keeps its
 * address and name text boxes in two-way sync with that model. CreateViewModel returns the cached
 * instance if there is one; otherwise it builds a new one and Registers it. Registering subscribes
 * to the model and to both text boxes, and records each text box against its model so text
 * handlers can find the model. A text edit writes back into the model and clears Synchronized. A
 * model change copies the value back into the box and refreshes that field's validation message.
 * RemoveViewModel unsubscribes everything and drops both lookup entries.
 */
#region

using System;
using System.Collections.Generic;
using System.ComponentModel;
using ElvaRia.Upload.Forms.ServerConnection.Models;
using ElvaRia.Upload.Forms.ServerConnection.Resources;
using ElvaRia.Upload.Forms.ServerConnection.ViewModels;
using ElvaRia.Upload.Forms.ViewModels;
using ServiceContainer = System.ComponentModel.Design.ServiceContainer;
using ServiceProvider = System.IServiceProvider;

#endregion

namespace ElvaRia.Upload.Forms.ServerConnection.ViewModelControllers {
    #region

    using Controllers;

    #endregion

    /// <summary>
    /// Each registered model owns exactly one entry in viewModels and two entries in models, one
    /// per text box, until it is unregistered.
    /// </summary>
    internal class ServerLocationViewViewModelController : IDisposable, ServiceProvider, IViewModelController {
        private bool disposed;
        private ServiceContainer services;
        /// <summary>
        /// Reverse lookup from each text box view model to its ServerStatusModel, so a Text change
        /// can be turned into a model update.
        /// </summary>
        private Dictionary<TextBoxViewModel, ServerStatusModel> models;
        /// <summary>
        /// Cache keyed by the model, so a repeated CreateViewModel for the same model returns the
        /// view model built first.
        /// </summary>
        private Dictionary<ServerStatusModel, ServerLocationViewViewModel> viewModels;

        #region IDisposable

        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion

        #region IServiceProvider

        /// <summary>
        /// The container was built with the constructor's parent provider, so services not added to
        /// it are looked up in that parent.
        /// </summary>
        object ServiceProvider.GetService(Type serviceType) => services?.GetService(serviceType);

        #endregion

        #region IViewModelController

        /// <summary>
        /// A parameter that is not a Parameter fails the cast. A null parameter, or a null
        /// ServerStatusModel, throws inside GetViewModel before anything is created.
        /// </summary>
        ViewModelBase IViewModelController.CreateViewModel(object parameter) {
            Parameter para = (Parameter) parameter;
            // LocalServer is read only when the view model is first built; later calls for the
            // same model return it unchanged, whatever flag they pass.
            ServerLocationViewViewModel viewModel = GetViewModel(para);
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
            public bool LocalServer { get; set; }
            public ServerStatusModel ServerStatusModel { get; set; }
        }

        public ServerLocationViewViewModelController(ServiceProvider parentProvider) {
            services = new ServiceContainer(parentProvider);
            viewModels = new Dictionary<ServerStatusModel, ServerLocationViewViewModel>();
            models = new Dictionary<TextBoxViewModel, ServerStatusModel>();
        }

        ~ServerLocationViewViewModelController() => Dispose(false);

        /// <summary>
        /// The disposing flag is not consulted, so Dispose and the finalizer do the same work. The
        /// disposed guard makes it run once, and an exception from the container is swallowed so
        /// the flag is still set.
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

        private string GetServerAddress(ServerStatusModel model) => model.ServerAddress;

        private string GetServerName(ServerStatusModel model) => model.ServerName;

        /// <summary>
        /// A local server makes both boxes read-only. The progress messages start Collapsed. The
        /// invalid messages start empty and are filled only when the model later raises a
        /// ServerAddress or ServerName change.
        /// </summary>
        private ServerLocationViewViewModel CreateViewModel(Parameter para) {
            bool readOnly = para.LocalServer;

            string serverAddressTitle = TextStrings.ServerAddressFieldTitle;
            string serverNameTitle = TextStrings.ServerNameFieldTitle;
            string title = TextStrings.ServerLocationSectionTitle;

            ServerStatusModel serverStatusModel = para.ServerStatusModel;

            InputWithValidationViewViewModel serverAddressViewViewModel =
                new InputWithValidationViewViewModel {
                    ContentViewViewModel = new TextBoxViewModel {
                        ReadOnly = readOnly,
                        Text = GetServerAddress(serverStatusModel)
                    },
                    InvalidMessageViewViewModel = new MessageViewViewModel(),
                    ProgressMessageViewViewModel = new MessageViewViewModel {MessageVisibility = System.Windows.Visibility.Collapsed}
                };

            InputWithValidationViewViewModel serverNameViewViewModel =
                new InputWithValidationViewViewModel {
                    ContentViewViewModel = new TextBoxViewModel {
                        ReadOnly = readOnly,
                        Text = GetServerName(serverStatusModel)
                    },
                    InvalidMessageViewViewModel = new MessageViewViewModel(),
                    ProgressMessageViewViewModel = new MessageViewViewModel {MessageVisibility = System.Windows.Visibility.Collapsed}
                };

            ServerLocationViewViewModel viewModel = new ServerLocationViewViewModel {
                ServerAddressTitle = serverAddressTitle,
                ServerAddressViewViewModel = serverAddressViewViewModel,
                ServerNameTitle = serverNameTitle,
                ServerNameViewViewModel = serverNameViewViewModel,
                Title = title
            };

            return viewModel;
        }

        /// <summary>
        /// ContainsKey throws ArgumentNullException on a null model; unknown models return null,
        /// which CreateViewModel uses to decide whether to build.
        /// </summary>
        private ServerLocationViewViewModel GetViewModel(Parameter para) {
            Dictionary<ServerStatusModel, ServerLocationViewViewModel> dict = viewModels;
            ServerStatusModel model = para.ServerStatusModel;
            if (dict.ContainsKey(model))
                return dict[model];
            return null;
        }

        /// <summary>
        /// Called only after GetViewModel returned null, so vDict.Add cannot find a duplicate key.
        /// The text boxes are new instances, so the models entries cannot collide either.
        /// </summary>
        private void Register(Parameter para, ServerLocationViewViewModel viewModel) {
            Dictionary<ServerStatusModel, ServerLocationViewViewModel> vDict = viewModels;
            Dictionary<TextBoxViewModel, ServerStatusModel> tDict = models;
            ServerStatusModel model = para.ServerStatusModel;

            vDict.Add(model, viewModel);
            model.PropertyChanged += model_PropertyChanged;

            TextBoxViewModel serverAddressViewViewModel = viewModel.ServerAddressViewViewModel.ContentViewViewModel;

            tDict.Add(serverAddressViewViewModel, model);
            serverAddressViewViewModel.PropertyChanged += serverAddressViewViewModel_PropertyChanged;

            TextBoxViewModel serverNameViewViewModel = viewModel.ServerNameViewViewModel.ContentViewViewModel;

            tDict.Add(serverNameViewViewModel, model);
            serverNameViewViewModel.PropertyChanged += serverNameViewViewModel_PropertyChanged;
        }

        /// <summary>
        /// Precondition: the model is registered, which the caller checks; vDict[model] throws
        /// otherwise. Handlers are detached before the entries are removed.
        /// </summary>
        private void Unregister(Parameter para) {
            Dictionary<ServerStatusModel, ServerLocationViewViewModel> vDict = viewModels;
            Dictionary<TextBoxViewModel, ServerStatusModel> tDict = models;
            ServerStatusModel model = para.ServerStatusModel;
            ServerLocationViewViewModel viewModel = vDict[model];

            TextBoxViewModel serverAddressViewViewModel = viewModel.ServerAddressViewViewModel.ContentViewViewModel;
            serverAddressViewViewModel.PropertyChanged -= serverAddressViewViewModel_PropertyChanged;
            tDict.Remove(serverAddressViewViewModel);

            TextBoxViewModel serverNameViewViewModel = viewModel.ServerNameViewViewModel.ContentViewViewModel;
            serverNameViewViewModel.PropertyChanged -= serverNameViewViewModel_PropertyChanged;
            tDict.Remove(serverNameViewViewModel);

            model.PropertyChanged -= model_PropertyChanged;
            vDict.Remove(model);
        }

        /// <summary>
        /// A null or empty address counts as no error and hides the message with Hidden rather than
        /// Collapsed. For example, a non-empty address that DataUtil rejects sets
        /// InvalidServerAddress and makes it Visible.
        /// </summary>
        private void UpdateAfterModelServerAddressInvalidMessage(ServerStatusModel model) {
            ServerLocationViewViewModel viewModel = viewModels[model];
            string address = model.ServerAddress;
            string message = null;
            System.Windows.Visibility visibility = System.Windows.Visibility.Hidden;

            if (!string.IsNullOrEmpty(address) &&
                !DataUtil.IsServerAddressValid(address)) {
                message = ServerPingText.InvalidServerAddress;
                visibility = System.Windows.Visibility.Visible;
            }

            viewModel.ServerAddressViewViewModel.InvalidMessageViewViewModel.Message = message;
            viewModel.ServerAddressViewViewModel.InvalidMessageViewViewModel.MessageVisibility = visibility;
        }

        /// <summary>
        /// If the text box raises a Text change in response, UpdateAfterViewModelServerAddress
        /// finds the model already holds that text and stops, which ends the round trip.
        /// </summary>
        private void UpdateAfterModelServerAddress(ServerStatusModel model) {
            Dictionary<ServerStatusModel, ServerLocationViewViewModel> vDict = viewModels;
            vDict[model].ServerAddressViewViewModel.ContentViewViewModel.Text = GetServerAddress(model);
        }

        private void UpdateAfterModelServerNameInvalidMessage(ServerStatusModel model) {
            ServerLocationViewViewModel viewModel = viewModels[model];
            string name = model.ServerName;
            string message = null;
            System.Windows.Visibility visibility = System.Windows.Visibility.Hidden;

            if (!string.IsNullOrEmpty(name) &&
                !DataUtil.IsServerNameValid(name)) {
                message = ServerPingText.InvalidServerName;
                visibility = System.Windows.Visibility.Visible;
            }

            viewModel.ServerNameViewViewModel.InvalidMessageViewViewModel.Message = message;
            viewModel.ServerNameViewViewModel.InvalidMessageViewViewModel.MessageVisibility = visibility;
        }

        private void UpdateAfterModelServerName(ServerStatusModel model) {
            Dictionary<ServerStatusModel, ServerLocationViewViewModel> vDict = viewModels;
            vDict[model].ServerNameViewViewModel.ContentViewViewModel.Text = GetServerName(model);
        }

        /// <summary>
        /// When the typed address differs from the model's, the name box is cleared first. Its Text
        /// handler then writes an empty name into the model. Only after that is the new address
        /// written.
        /// </summary>
        private void UpdateAfterViewModelServerAddress(TextBoxViewModel serverAddressViewViewModel) {
            Dictionary<TextBoxViewModel, ServerStatusModel> dict = models;
            ServerStatusModel model = dict[serverAddressViewViewModel];

            string newServerAddress = serverAddressViewViewModel.Text;
            if (model.ServerAddress != newServerAddress) {
                try {
                    ServerLocationViewViewModel viewModel = viewModels[model];
                    // RaisingEvent is off only while the name box is cleared. The finally block
                    // restores it even if that step throws.
                    model.RaisingEvent = false;
                    viewModel.ServerNameViewViewModel.ContentViewViewModel.Text = string.Empty;
                } finally {
                    model.RaisingEvent = true;
                }
                // Any address edit leaves the model unsynchronized until something else sets
                // Synchronized again.
                model.Synchronized = false;

                model.ServerAddress = newServerAddress;
            }
        }

        /// <summary>
        /// Unlike an address edit, a name edit leaves the address untouched; it only clears
        /// Synchronized and stores the new name.
        /// </summary>
        private void UpdateAfterViewModelServerName(TextBoxViewModel serverNameViewViewModel) {
            Dictionary<TextBoxViewModel, ServerStatusModel> dict = models;
            ServerStatusModel model = dict[serverNameViewViewModel];

            string newServerName = serverNameViewViewModel.Text;
            if (model.ServerName != newServerName) {
                model.Synchronized = false;
                model.ServerName = serverNameViewViewModel.Text;
            }
        }

        /// <summary>
        /// Property names are matched as literal strings, and other properties are ignored. The box
        /// text is refreshed before its validation message.
        /// </summary>
        private void model_PropertyChanged(object sender, PropertyChangedEventArgs e) {
            ServerStatusModel model = (ServerStatusModel) sender;
            string propertyName = e.PropertyName;
            switch (propertyName) {
                case "ServerAddress":
                    UpdateAfterModelServerAddress(model);
                    UpdateAfterModelServerAddressInvalidMessage(model);
                    break;
                case "ServerName":
                    UpdateAfterModelServerName(model);
                    UpdateAfterModelServerNameInvalidMessage(model);
                    break;
            }
        }

        /// <summary>
        /// Only Text changes matter; the sender is one of the address boxes subscribed in Register.
        /// </summary>
        private void serverAddressViewViewModel_PropertyChanged(object sender, PropertyChangedEventArgs e) {
            TextBoxViewModel viewModel = (TextBoxViewModel) sender;
            string propertyName = e.PropertyName;
            switch (propertyName) {
                case "Text":
                    UpdateAfterViewModelServerAddress(viewModel);
                    break;
            }
        }

        /// <summary>
        /// Only Text changes matter; the sender is one of the name boxes subscribed in Register.
        /// </summary>
        private void serverNameViewViewModel_PropertyChanged(object sender, PropertyChangedEventArgs e) {
            TextBoxViewModel viewModel = (TextBoxViewModel) sender;
            string propertyName = e.PropertyName;
            switch (propertyName) {
                case "Text":
                    UpdateAfterViewModelServerName(viewModel);
                    break;
            }
        }
    }
}
