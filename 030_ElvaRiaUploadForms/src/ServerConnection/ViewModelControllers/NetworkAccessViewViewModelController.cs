/*
 * Builds the network access section of the server connection screen and keeps its remote-admin
 * option in step with the NetworkAccessModel in both directions. View models are cached per model
 * object, not per Guid. When one is created, Register subscribes to PropertyChanged on both the
 * model and the view model, and Unregister detaches both before dropping the entry. A model change
 * to RemoteAdminAllowed is copied into the view model and enables or disables the nested paths
 * view. A change made in the view model is written back to the model and clears its Synchronized
 * flag.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using ElvaRia.Upload.Forms.ServerConnection.Models;
using ElvaRia.Upload.Forms.ServerConnection.Resources;
using ElvaRia.Upload.Forms.ServerConnection.ViewModels;

namespace ElvaRia.Upload.Forms.ServerConnection.ViewModelControllers
{    


    internal class NetworkAccessViewViewModelController :
        IDisposable,
        IServiceProvider,
        IViewModelController
    {
        public NetworkAccessViewViewModelController(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);

            viewModels = new Dictionary<NetworkAccessModel, NetworkAccessViewViewModel>();
        }

        ~NetworkAccessViewViewModelController()
        {
            Dispose(false);
        }

        bool disposed;

        ServiceContainer services;

        /// <summary>
        /// Keyed by the model object, so both event handlers can find their partner; the dictionary
        /// uses the model's equality, which is reference equality unless NetworkAccessModel
        /// overrides it.
        /// </summary>
        Dictionary<NetworkAccessModel, NetworkAccessViewViewModel> viewModels;

        NetworkAccessViewViewModel CreateViewModel(Parameter para)
        {
            var allowRemoteAdminOptionDescription = TextStrings.AllowRemoteAdminOptionDescription;
            var title = TextStrings.NetworkPathSectionTitle;

            var model = para.NetworkAccessModel;

            // The initial value is copied once; later model changes arrive through
            // model_PropertyChanged.
            var remoteAdminAllowed = model.RemoteAdminAllowed;

            var local = para.LocalServer;

            var browseDirectoryCommand = para.BrowseDirectoryCommand;
            var browseFileCommand = para.BrowseFileCommand;

            // For a local server the remote-admin option is shown and the local wording is used;
            // with LocalServer false the option is collapsed and the remote-server description is
            // chosen.
            var allowRemoteAdminOptionDescriptionViewVisibility = local ? Visibility.Visible : Visibility.Collapsed;

            var networkPathSectionDescription = local ? NetworkPathText.SectionDescriptionLocalServer 
                                                             : NetworkPathText.SectionDescriptionRemoteServer;

            var networkPathsModel = model.NetworkPathsModel;

            IViewModelController networkPathsViewViewModelController = this.GetService<NetworkPathsViewViewModelController>();

            // The same browse commands and LocalServer flag pass down to the paths child, together
            // with this model's NetworkPathsModel.
            var networkPathsViewViewModel = (NetworkPathsViewViewModel)networkPathsViewViewModelController.CreateViewModel(new NetworkPathsViewViewModelController.Parameter
            {
                BrowseDirectoryCommand = browseDirectoryCommand,
                BrowseFileCommand = browseFileCommand,
                LocalServer = local,
                NetworkPathsModel = networkPathsModel
            });

            var viewModel = new NetworkAccessViewViewModel
            {
                AllowRemoteAdminOptionDescription = allowRemoteAdminOptionDescription,
                NetworkPathSectionDescription = networkPathSectionDescription,
                NetworkPathsViewViewModel = networkPathsViewViewModel,
                RemoteAdminAllowed = remoteAdminAllowed,
                RemoteAdminAllowedViewVisibility = allowRemoteAdminOptionDescriptionViewVisibility,
                Title = title
            };

            return viewModel;
        }

        NetworkAccessViewViewModel GetViewModel(Parameter para)
        {
            var model = para.NetworkAccessModel;

            if (viewModels.ContainsKey(model))
            {
                return viewModels[model];
            }

            return null;
        }

        void Register(Parameter para, NetworkAccessViewViewModel viewModel)
        {
            var model = para.NetworkAccessModel;

            // Add throws if the model is already registered; CreateViewModel reaches this point
            // only after a lookup has failed.
            viewModels.Add(model, viewModel);

            // Both subscriptions are needed for the two-way sync, and they keep this controller
            // attached to the model and the view model until Unregister removes them.
            model.PropertyChanged += model_PropertyChanged;

            viewModel.PropertyChanged += viewModel_PropertyChanged;
        }

        void Unregister(Parameter para)
        {
            var model = para.NetworkAccessModel;

            // The indexer throws if the model is absent, but RemoveViewModel checks for the entry
            // first. The handlers are detached before the entry is removed, so no event arrives
            // for a model that is no longer in the dictionary.
            var viewModel = viewModels[model];

            viewModel.PropertyChanged -= viewModel_PropertyChanged;

            model.PropertyChanged -= model_PropertyChanged;

            viewModels.Remove(model);
        }

        void UpdateAfterModelRemoteAdminAllowedStatus(NetworkAccessModel model)
        {
            // The model handler is attached only while the model is registered, so the lookup
            // succeeds. Both branches set the flag and the paths view's enabled state to the same
            // value: true makes the paths list editable, and false disables it.
            var viewModel = viewModels[model];
            if (model.RemoteAdminAllowed)
            {
                viewModel.RemoteAdminAllowed = true;
                viewModel.NetworkPathsViewViewModel.PathsViewEnabled = true;
            }
            else
            {
                viewModel.RemoteAdminAllowed = false;
                viewModel.NetworkPathsViewViewModel.PathsViewEnabled = false;
            }
        }

        void UpdateAfterViewModelRemoteAdminAllowedStatus(NetworkAccessViewViewModel viewModel)
        {
            // Finds the model by a linear scan of the entries; the handler that calls this is
            // attached only while the view model is registered, so a match exists.
            var model = viewModels.Where(p => p.Value == viewModel).Select(p => p.Key).FirstOrDefault();

            // The comparison keeps a value just copied from the model from being written back. If
            // the view model raises a change for that copy, the values already match, so the model
            // is left alone and Synchronized is cleared only by a real change in the view model.
            if (model.RemoteAdminAllowed != viewModel.RemoteAdminAllowed)
            {
                model.RemoteAdminAllowed = viewModel.RemoteAdminAllowed;

                model.Synchronized = false;
            }

        }

        void model_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            var model = (NetworkAccessModel)sender;
            switch (e.PropertyName)
            {
                // Property names are matched as literal strings, and changes to any other property
                // are ignored.
                case "RemoteAdminAllowed":
                    UpdateAfterModelRemoteAdminAllowedStatus(model);
                    break;
            }
        }

        void viewModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            var viewModel = (NetworkAccessViewViewModel)sender;
            switch (e.PropertyName)
            {
                case "RemoteAdminAllowed":
                    UpdateAfterViewModelRemoteAdminAllowedStatus(viewModel);
                    break;
            }
        }

        public class Parameter
        {
            public bool LocalServer { get; set; }

            public ICommand BrowseDirectoryCommand { get; set; }

            public ICommand BrowseFileCommand { get; set; }

            public NetworkAccessModel NetworkAccessModel { get; set; }
        }

        #region Implementation of IDisposable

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

        #endregion

        #region Implementation of IServiceProvider

        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }

            return null;
        }

        #endregion

        #region Implementation of IViewModelController

        ViewModelBase IViewModelController.CreateViewModel(object parameter)
        {
            var para = (Parameter)parameter;

            var viewModel = GetViewModel(para);

            if (viewModel == null)
            {
                viewModel = CreateViewModel(para);

                Register(para, viewModel);
            }

            return viewModel;
        }

        ViewModelBase IViewModelController.GetViewModel(object parameter)
        {
            var para = (Parameter)parameter;

            return GetViewModel(para);
        }

        void IViewModelController.RemoveViewModel(object parameter)
        {
            var para = (Parameter)parameter;

            var viewModel = GetViewModel(para);

            if (viewModel != null)
            {
                // Removal goes through Unregister, which also detaches both event handlers, so the
                // model and view model stop calling into this controller.
                Unregister(para);
            }
        }

        #endregion
    }
}
