/*
 * Creates one NetworkPathsViewViewModel per NetworkPathsModel, composing a child path view for
 * each path through the NetworkPathViewViewModelController resolved from services. A create call
 * returns the cached view model or builds a new one and registers it. Registering subscribes to
 * the model's PropertyChanged so that the NetworkPathsEnabled flag stays mirrored in the view.
 * Parameters are cast explicitly, so passing any other type throws InvalidCastException.
 */
using System;
using System.ComponentModel.Design;
using System.Windows;
using System.Windows.Input;
using ElvaRia.CvControls;
using ElvaRia.Upload.Forms.ServerConnection.Commands;
using ElvaRia.Upload.Forms.ServerConnection.Models;
using ElvaRia.Upload.Forms.ServerConnection.Resources;
using ElvaRia.Upload.Forms.ServerConnection.ViewModels;
using ElvaRia.Upload.Forms.ViewModels;

namespace ElvaRia.Upload.Forms.ServerConnection.ViewModelControllers
{
    partial class NetworkPathsViewViewModelController : IViewModelController
    {
        /// <summary>
        /// Inputs for create, get and remove. NetworkPathsModel is the lookup key, and the rest is
        /// read only while building a new view model.
        /// </summary>
        public class Parameter
        {
            #region Properties

            public bool LocalServer { get; set; }

            /// <summary>
            /// Given to the binary directory and local cache path views as their browse command.
            /// </summary>
            public ICommand BrowseDirectoryCommand { get; set; }

            /// <summary>
            /// Given to the database file path view as its browse command.
            /// </summary>
            public ICommand BrowseFileCommand { get; set; }

            public NetworkPathsModel NetworkPathsModel { get; set; }

            #endregion
        }
    }

    partial class NetworkPathsViewViewModelController : IDisposable, IServiceProvider, IViewModelController
    {
        /// <summary>
        /// Set after the first disposal so that later Dispose calls do nothing.
        /// </summary>
        bool disposed;
        /// <summary>
        /// Container chained to the parent provider. It supplies the
        /// NetworkPathViewViewModelController used to build the child views.
        /// </summary>
        ServiceContainer services;

        #region Implementation of IDisposable

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion

        #region Dispose pattern

        /// <summary>
        /// Runs at most once per instance and disposes the container from both Dispose and the
        /// finalizer. Exceptions from the container are swallowed, so the flag is still set.
        /// </summary>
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

        #endregion

        #region Implementation of IServiceProvider

        /// <summary>
        /// Returns null only when no container exists. Otherwise the container answers, falling
        /// back to its parent provider.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            else
            {
                return null;
            }
        }

        #endregion

        #region Implementation of IViewModelController

        /// <summary>
        /// Idempotent per model: a second call with the same NetworkPathsModel returns the existing
        /// view model and ignores the new commands and LocalServer flag.
        /// </summary>
        ViewModelBase IViewModelController.CreateViewModel(object parameter)
        {
            var para = (Parameter)parameter;

            var viewModel = GetViewModel(para);

            if (viewModel == null)
            {
                viewModel = CreateModel(para);

                Register(para, viewModel);
            }

            return viewModel;
        }

        /// <summary>
        /// Lookup only, returning null when the model has not been registered.
        /// </summary>
        ViewModelBase IViewModelController.GetViewModel(object parameter)
        {
            var para = (Parameter)parameter;

            return GetViewModel(para);
        }

        /// <summary>
        /// Removing an unregistered model does nothing.
        /// </summary>
        void IViewModelController.RemoveViewModel(object parameter)
        {
            var para = (Parameter)parameter;

            var viewModel = GetViewModel(para);

            if (viewModel != null)
            {
                Unregister(para);
            }
        }

        #endregion
    }

    partial class NetworkPathsViewViewModelController
    {
        #region General methods

        public NetworkPathsViewViewModelController(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);

            viewModels = new System.Collections.Generic.Dictionary<NetworkPathsModel, NetworkPathsViewViewModel>();
        }

        ~NetworkPathsViewViewModelController()
        {
            Dispose(false);
        }

        #endregion

        #region Customized methods

        #region Create model

        /// <summary>
        /// Builds the composite view model without registering it. Each child view is obtained
        /// through the child controller's CreateViewModel. If a path model was already registered
        /// there, the existing child is returned as it was first built.
        /// </summary>
        NetworkPathsViewViewModel CreateModel(Parameter para)
        {
            #region Parameters

            var localServer = para.LocalServer;
            var networkPathsModel = para.NetworkPathsModel;
            var browseDirectoryCommand = para.BrowseDirectoryCommand;
            var browseFileCommand = para.BrowseFileCommand;
            // The initial enabled state is copied once here. Later changes arrive through
            // model_PropertyChanged.
            var networkPathsEnabled = networkPathsModel.NetworkPathsEnabled;

            #endregion

            var viewModel = new NetworkPathsViewViewModel
                            {
                                PathsViewEnabled = networkPathsEnabled
                            };

            IViewModelController networkPathViewViewModelController = services.GetService<NetworkPathViewViewModelController>();

            // The child slot is chosen by path type. A path of any other type gets no child view,
            // and a later path of the same type overwrites the earlier slot.
            foreach (var networkPathModel in networkPathsModel.NetworkPathModels)
            {
                switch (networkPathModel.NetworkPathType)
                {
                    case NetworkPathTypes.BinaryDirPath :
                        viewModel.BinaryDirPathPathViewViewModel = (NetworkPathViewViewModel)networkPathViewViewModelController.CreateViewModel(new NetworkPathViewViewModelController.Parameter
                                                                                                                                                {
                                                                                                                                                    BrowsePathCommand = browseDirectoryCommand,
                                                                                                                                                    LocalServer = localServer,
                                                                                                                                                    NetworkPathModel = networkPathModel,
                                                                                                                                                    PathNameTitle = TextStrings.BinaryDirPathTitle
                                                                                                                                                });
                        break;

                    // The database path is a file, so it gets the file browse command, while the
                    // two directory paths get the directory one.
                    case NetworkPathTypes.DatabaseFilePath :
                        viewModel.DatabaseFilePathViewViewModel = (NetworkPathViewViewModel)networkPathViewViewModelController.CreateViewModel(new NetworkPathViewViewModelController.Parameter
                                                                                                                                                {
                                                                                                                                                    BrowsePathCommand = browseFileCommand,
                                                                                                                                                    LocalServer = localServer,
                                                                                                                                                    NetworkPathModel = networkPathModel,
                                                                                                                                                    PathNameTitle = TextStrings.DatabaseFilePathTitle
                                                                                                                                                });
                        break;

                    case NetworkPathTypes.LocalCacheDirPath :
                        viewModel.LocalCacheDirPathPathViewViewModel = (NetworkPathViewViewModel)networkPathViewViewModelController.CreateViewModel(new NetworkPathViewViewModelController.Parameter
                                                                                                                                                    {
                                                                                                                                                        BrowsePathCommand = browseDirectoryCommand,
                                                                                                                                                        LocalServer = localServer,
                                                                                                                                                        NetworkPathModel = networkPathModel,
                                                                                                                                                        PathNameTitle = TextStrings.LocalCacheDirPathTitle
                                                                                                                                                    });
                        break;
                }
            }

            return viewModel;
        }

        #endregion

        #region Get view model

        /// <summary>
        /// Keyed by the model instance. A model that has not been registered yields null.
        /// </summary>
        NetworkPathsViewViewModel GetViewModel(Parameter para)
        {
            var model = para.NetworkPathsModel;

            if (viewModels.ContainsKey(model)) return viewModels[model];

            return null;
        }

        #endregion

        #region Register / unregister view model

        /// <summary>
        /// Dictionary.Add throws on a duplicate model. CreateViewModel calls this only after
        /// GetViewModel returned null.
        /// </summary>
        void Register(Parameter para, NetworkPathsViewViewModel viewModel)
        {
            var model = para.NetworkPathsModel;

            viewModels.Add(model, viewModel);
            model.PropertyChanged += model_PropertyChanged;
        }

        /// <summary>
        /// Detaches the handler before removing the entry, so a late event cannot reach a model
        /// that has already been removed.
        /// </summary>
        void Unregister(Parameter para)
        {
            var model = para.NetworkPathsModel;

            model.PropertyChanged -= model_PropertyChanged;
            viewModels.Remove(model);
        }

        #endregion

        #region Update view model

        /// <summary>
        /// Mirrors the model's flag into the view. The model must be registered, or the dictionary
        /// indexer throws.
        /// </summary>
        void UpdateAfterModelNetworkPathsEnabledStatus(NetworkPathsModel model)
        {
            var viewModel = viewModels[model];

            var enabled = model.NetworkPathsEnabled;

            viewModel.PathsViewEnabled = enabled;
        }

        #endregion

        #endregion

        #region Models and view models

        /// <summary>
        /// Registered composite view models, keyed by their NetworkPathsModel.
        /// </summary>
        System.Collections.Generic.Dictionary<NetworkPathsModel, NetworkPathsViewViewModel> viewModels;

        #endregion

        #region Model event handling

        /// <summary>
        /// The sender is cast explicitly, and only NetworkPathsEnabled changes are acted on. Every
        /// other property name falls through without effect.
        /// </summary>
        void model_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            var model = (NetworkPathsModel)sender;
            var propertyName = e.PropertyName;

            switch (propertyName)
            {
                case "NetworkPathsEnabled" :
                    UpdateAfterModelNetworkPathsEnabledStatus(model);
                    return;
            }
        }

        #endregion
    }
}
