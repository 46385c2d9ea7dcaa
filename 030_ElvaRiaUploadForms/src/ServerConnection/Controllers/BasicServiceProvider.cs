using System;
using System.ComponentModel.Design;
using ElvaRia.Upload.Forms.ServerConnection.Commands;
using ElvaRia.Upload.Forms.ServerConnection.ModelControllers;
using ElvaRia.Upload.Forms.ServerConnection.ViewModelControllers;

namespace ElvaRia.Upload.Forms.ServerConnection.Controllers
{
    /// <summary>
    /// Process-wide root of the server-connection dialog's services: setting managers (unless the
    /// parent provider has them), queriers, the model sync monitor, commands, model controllers
    /// and view-model controllers. Services stays null until InitializeServices has finished.
    /// </summary>
    public static class BasicServiceProvider
    {
        private static readonly Guid serviceGuid = Guid.NewGuid();
        private static ServiceContainer basicServices;

        public static Guid ServiceGuid
        {
            get { return serviceGuid; }
        }

        public static IServiceProvider Services
        {
            get { return basicServices; }
        }

        /// <summary>
        /// Only the first call does any work.
        /// </summary>
        public static void InitializeServices(IServiceProvider parentProvider)
        {
            if (basicServices != null)
                return;

            ServiceContainer services = new ServiceContainer(parentProvider);

            if (parentProvider == null || parentProvider.GetService(typeof(IPublisherSettingManager)) == null)
                services.AddService(typeof(IPublisherSettingManager), new PublisherSettingManager());
            if (parentProvider == null || parentProvider.GetService(typeof(IServerSettingManager)) == null)
                services.AddService(typeof(IServerSettingManager), new ServerSettingManager());

            var networkPathQuerier = new NetworkPathQuerier(services);
            services.AddService(typeof(INetworkPathQuerier), networkPathQuerier);
            var serverStatusQuerier = new ServerStatusQuerier(services);
            services.AddService(typeof(IServerStatusQuerier), serverStatusQuerier);

            IModelSyncMonitor monitor = new AllModelSyncMonitor(services);
            services.AddService(typeof(IModelSyncMonitor), monitor);
            monitor.Register(networkPathQuerier);
            monitor.Register(serverStatusQuerier);

            services.AddService(typeof(AcceptCommand), new AcceptCommand(services));
            services.AddService(typeof(ApplyCommand), new ApplyCommand(services));
            services.AddService(typeof(CancelCommand), new CancelCommand(services));
            services.AddService(typeof(RefreshCommand), new RefreshCommand(services));
            services.AddService(typeof(BrowseDirectoryCommand), new BrowseDirectoryCommand(services));
            services.AddService(typeof(BrowseFileCommand), new BrowseFileCommand(services));
            services.AddService(typeof(CreateNetworkShareCommand), new CreateNetworkShareCommand(services));

            services.AddService(typeof(ServerStatusModelController), new ServerStatusModelController(services));
            services.AddService(typeof(NetworkAccessModelController), new NetworkAccessModelController(services));

            var mainViewViewModelController = new MainViewViewModelController(services);
            services.AddService(typeof(MainViewViewModelController), mainViewViewModelController);
            services.AddService(typeof(IViewModelController), mainViewViewModelController);
            services.AddService(typeof(MainControlPanelViewViewModelController), new MainControlPanelViewViewModelController(services));
            services.AddService(typeof(ServerLocationViewViewModelController), new ServerLocationViewViewModelController(services));
            services.AddService(typeof(ServerStatusViewViewModelController), new ServerStatusViewViewModelController(services));
            services.AddService(typeof(NetworkAccessViewViewModelController), new NetworkAccessViewViewModelController(services));
            services.AddService(typeof(NetworkPathsViewViewModelController), new NetworkPathsViewViewModelController(services));
            services.AddService(typeof(NetworkPathViewViewModelController), new NetworkPathViewViewModelController(services));

            basicServices = services;
        }
    }
}
