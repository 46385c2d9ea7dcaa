/*
 * Builds and caches the top-level view model of the server connection screen, one per Guid. On a
 * cache miss it asks three child controllers, obtained through GetService, for the server
 * location, server status and network access view models, and groups them into a
 * ServerConnectionViewViewModel. It then adds the button panel from
 * MainControlPanelViewViewModelController under the same Id. Commands, models and the local-server
 * flag flow from this controller's Parameter into each child's Parameter. Lookup, removal, service
 * resolution and disposal follow the same pattern as the panel controller: a keyed dictionary, a
 * parent-backed ServiceContainer and a dispose-once flag.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Windows.Input;
using ElvaRia.Upload.Forms.ServerConnection.Models;
using ElvaRia.Upload.Forms.ServerConnection.ViewModels;

namespace ElvaRia.Upload.Forms.ServerConnection.ViewModelControllers
{
    internal class MainViewViewModelController :
        IDisposable,
        IServiceProvider,
        IViewModelController
    {
        public MainViewViewModelController(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);

            viewModels = new Dictionary<Guid, MainViewViewModel>();
        }

        ~MainViewViewModelController()
        {
            Dispose(false);
        }

        bool disposed;

        ServiceContainer services;

        /// <summary>
        /// Maps each Id to its composed view model; removing an entry here does not remove the
        /// child view models that the child controllers keep in their own caches.
        /// </summary>
        Dictionary<Guid, MainViewViewModel> viewModels;

        MainViewViewModel CreateViewModel(Parameter para)
        {
            var id = para.Id;

            var acceptCommand = para.AcceptCommand;
            var cancelCommand = para.CancelCommand;
            var applyCommand = para.ApplyCommand;
            var browseDirectoryCommand = para.BrowseDirectoryCommand;
            var browseFileCommand = para.BrowseFileCommand;
            var refreshCommand = para.RefreshCommand;

            var networkAccessModel = para.NetworkAccessModel;
            var serverStatusModel = para.ServerStatusModel;

            var isLocalServer = para.LocalServer;

            IViewModelController serverLocationViewViewModelController = this.GetService<ServerLocationViewViewModelController>();
            // The same ServerStatusModel instance goes to both the location child and the status
            // child, so both read one shared status object.
            var serverLocationViewViewModel = (ServerLocationViewViewModel)serverLocationViewViewModelController.CreateViewModel(new ServerLocationViewViewModelController.Parameter
            {
                LocalServer = isLocalServer,
                ServerStatusModel = serverStatusModel
            });

            IViewModelController serverStatusViewViewModelController = this.GetService<ServerStatusViewViewModelController>();
            var serverStatusViewViewModel = (ServerStatusViewViewModel)serverStatusViewViewModelController.CreateViewModel(new ServerStatusViewViewModelController.Parameter
            {
                RefreshCommand = refreshCommand,
                ServerStatusModel = serverStatusModel
            });
            
            // NetworkAccessViewViewModelController caches by NetworkAccessModel. A second Id that
            // passes the same model therefore gets the existing network access view model, and the
            // browse commands and LocalServer flag given here are not applied to it.
            IViewModelController networkAccessViewViewModelController = this.GetService<NetworkAccessViewViewModelController>();
            var networkAccessViewViewModel = (NetworkAccessViewViewModel)networkAccessViewViewModelController.CreateViewModel(new NetworkAccessViewViewModelController.Parameter
            {
                BrowseDirectoryCommand = browseDirectoryCommand,
                BrowseFileCommand = browseFileCommand,
                LocalServer = isLocalServer,
                NetworkAccessModel = networkAccessModel
            });
            
            var serverConnectionViewViewModel = new ServerConnectionViewViewModel
            {
                NetworkAccessViewViewModel = networkAccessViewViewModel,
                ServerLocationViewViewModel = serverLocationViewViewModel,
                ServerStatusViewViewModel = serverStatusViewViewModel
            };
            
            // The panel is keyed by the same Id that keys this controller's entry, and its buttons
            // receive that Id as their command parameter.
            IViewModelController mainControlPanelViewViewModelController = this.GetService<MainControlPanelViewViewModelController>();
            var mainControlPanelViewViewModel = (MainControlPanelViewViewModel)mainControlPanelViewViewModelController.CreateViewModel(new MainControlPanelViewViewModelController.Parameter 
            { 
                AcceptCommand = acceptCommand, 
                ApplyCommand = applyCommand, 
                CancelCommand = cancelCommand, 
                Id = id 
            });

            // This controller attaches no event handlers to the result or to the models; it only
            // assembles the panel and the grouped server connection section.
            var viewModel = new MainViewViewModel
            {
                MainControlPanelViewViewModel = mainControlPanelViewViewModel,
                ServerConnectionViewViewModel = serverConnectionViewViewModel
            };

            return viewModel;
        }

        MainViewViewModel GetViewModel(Parameter para)
        {
            if (viewModels.ContainsKey(para.Id))
            {
                return viewModels[para.Id];
            }

            return null;
        }

        void Register(Parameter para, MainViewViewModel viewModel)
        {
            viewModels.Add(para.Id, viewModel);
        }

        void Unregister(Parameter para)
        {
            viewModels.Remove(para.Id);
        }

        public class Parameter
        {
            public Guid Id { get; set; }

            public bool LocalServer { get; set; }

            public ICommand AcceptCommand { get; set; }

            public ICommand CancelCommand { get; set; }

            public ICommand ApplyCommand { get; set; }

            public ICommand BrowseDirectoryCommand { get; set; }

            public ICommand BrowseFileCommand { get; set; }

            public ICommand RefreshCommand { get; set; }

            public NetworkAccessModel NetworkAccessModel { get; set; }

            public ServerStatusModel ServerStatusModel { get; set; }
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

        /// <summary>
        /// Creation happens once per Id: the first call composes the whole tree, and later calls
        /// with the same Id return the stored instance without asking the children again.
        /// </summary>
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
            // The cast accepts only this controller's own nested Parameter, even though the other
            // controllers have nested types with the same name.
            var para = (Parameter)parameter;

            var viewModel = GetViewModel(para);

            if (viewModel != null)
            {
                Unregister(para);
            }
        }

        #endregion
    }
}
