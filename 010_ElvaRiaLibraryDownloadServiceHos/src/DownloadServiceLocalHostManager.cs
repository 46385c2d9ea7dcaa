/*
 * Runs the download service host. The constructor builds a net.tcp address for this machine.
 * StartHosting then launches background tasks: three build a per-product service container into
 * the shared _providers dictionary, and one opens a WCF ServiceHost for the general service under
 * that address. Lookups through this object go to its own ServiceContainer, which falls back to
 * the parent provider passed to the constructor, so the log writer and other basic services come
 * from there. StopHosting closes the general host within ShutDownTimeout. Dispose stops hosting,
 * then disposes the main container and each per-product container. Failures in the background
 * tasks are only written to the log.
 */
using ElvaRia.Library.DownloadService.Host.Controllers;
using System;
using System.Collections.Concurrent;
using System.ServiceModel;
using System.Threading.Tasks;

namespace ElvaRia.Library.DownloadService.Host
{
    public sealed class DownloadServiceLocalHostManager : IDisposable, IServiceProvider
    {
        //Status
        private bool disposed = false;
        //service container
        private System.ComponentModel.Design.ServiceContainer services;
        //cached service providers for each service type
        private readonly ConcurrentDictionary<ProductTypes, IServiceProvider> _providers;
        /// <summary>
        /// General service path
        /// </summary>
        private const string GeneralServicePath = "DownloadService/General";
        //general service
        private ServiceHost generalHost;

        #region override implementation and inheritance
        /// <summary>
        /// Runs the shared cleanup and tells the GC to skip the finalizer, because the cleanup is
        /// already done.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Both Dispose and the finalizer end up here, and the disposed flag turns later calls into
        /// no-ops. Each step has its own try with an empty catch, so if one step fails the steps
        /// after it still run.
        /// </summary>
        private void Dispose(bool disposing)
        {
            if (!disposed)
            {
                // Hosting stops first, so the general service host closes before the containers
                // its service draws on are disposed.
                try
                {
                    // End host services

                    StopHosting();
                }
                catch { }
                try
                {
                    //dispose all services in container
                    services.Dispose();
                }
                catch { }
                // The per-product containers are held only in _providers, not in the main
                // container, so they need their own disposal pass.
                try
                {
                    //dispose each individual service container as well as their own services
                    DisposeAllServiceProviders();
                }
                catch { }

                disposed = true;
            }
        }

        /// <summary>
        /// Explicit implementation, so callers reach it through IServiceProvider, including this
        /// class's GetService&lt;T&gt; calls. A ServiceContainer looks in its own services first
        /// and then in the parent provider it was built with.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            return null;
        }

        public Uri ServerUri { get; set; }
        public TimeSpan ShutDownTimeout { get; set; }
        /// <summary>
        /// The address is resolved here, not in StartHosting. Setting or network changes after
        /// construction therefore take effect only if ServerUri is assigned again.
        /// </summary>
        public DownloadServiceLocalHostManager(IServiceProvider parentProvider)
        {
            services = new System.ComponentModel.Design.ServiceContainer(parentProvider);
            //default 30 seconds for the general host to close
            ShutDownTimeout = new TimeSpan(0, 0, 30);
            ServerUri = GetServerUri();
            _providers = new ConcurrentDictionary<ProductTypes, IServiceProvider>();
        }
        ~DownloadServiceLocalHostManager()
        {
            Dispose(false);
        }

        #endregion


        #region Public Funcs

        /// <summary>
        /// The property is copied once, so every background task uses the address as it stood at
        /// this call. The method returns at once and the tasks report only through the log.
        /// </summary>
        public void StartHosting()
        {
            var fixedServerUri = ServerUri;

            StartGeneralHostingAsync(fixedServerUri);
        }

        /// <summary>
        /// The timeout is copied at call time. If the general host's task has not yet assigned
        /// generalHost, nothing is closed.
        /// </summary>
        public void StopHosting()
        {
            var fixedTimeout = ShutDownTimeout;
            StopGeneralHosting(fixedTimeout);
        }

        /// <summary>
        /// Returns true when the online common service reports a connection error, or when getting
        /// or querying it throws. In the throwing case the exception is logged, not rethrown.
        /// Returns false when no such service is registered.
        /// </summary>
        public bool IsOnlineCommonServiceError()
        {
            var result = false;
            try
            {
                var onlineCommonService = this.GetService<ElvaRia.Library.Api.Client.IOnlineCommonService>();
                if (onlineCommonService != null)
                {
                    result = onlineCommonService.IsConnectionError();
                }
            }
            catch (Exception ex)
            {
                result = true;
                var logger = this.GetService<IWriter>();
                logger?.Write(ex, "An error occurred while retrieving the ElvaRia Online service status.", "{7C513DE2-1A87-4E22-948E-53D5BBA5541E}");
            }

            return result;
        }
        #endregion


        #region Private Funcs

        private Uri GetHostUri(string serverIp, int hostPort)
        {
            return new Uri(string.Format("{0}://{1}:{2}", Uri.UriSchemeNetTcp, serverIp, hostPort));
        }

        /// <summary>
        /// A local library server uses its local IP. Otherwise the remote server IP is used, and
        /// the DownloadServerAddress setting is the fallback when that IP is null or blank. The
        /// port always comes from the DownloadServerPort setting.
        /// </summary>
        private Uri GetServerUri()
        {
            string serverIP = null;
            using (var helper = new ElvaRiaPackageUtil.CvNetEx())
            {
                if (helper.IsLocalLibraryServer())
                    serverIP = helper.GetLocalServerIp().ToString();
                else
                {
                    serverIP = helper.GetRemoteServerIP();
                    if (string.IsNullOrWhiteSpace(serverIP))
                        serverIP = Properties.Settings.Default.DownloadServerAddress;
                }
            }

            var serverPort = Properties.Settings.Default.DownloadServerPort;
            return GetHostUri(serverIP, serverPort);
        }

        /// <summary>
        /// The cast works because the Create*Services methods return ServiceContainer instances
        /// typed as IServiceProvider.
        /// </summary>
        private void DisposeAllServiceProviders()
        {
            foreach (var provider in _providers)
            {
                (provider.Value as System.ComponentModel.Design.ServiceContainer).Dispose();
            }
        }

        /// <summary>
        /// Starts four independent tasks and does not wait for them, so they may finish in any
        /// order. The writer is resolved once here and captured by every task. The null-conditional
        /// calls let the tasks run when no writer is registered.
        /// </summary>
        private void StartGeneralHostingAsync(Uri serverUri)
        {
            var writer = this.GetService<IWriter>();

            //Host Hosted Collection Push To
            Task.Factory.StartNew(() =>
            {
                try
                {
                    writer?.Write(null, "Initializing Hosted Collection Push-To service...", "{9313608B-EA30-46A9-9EE0-907D3A3DE11B}");

                    // If creation throws, nothing is added for this product and the catch only
                    // logs the error. TryAdd returns false when the key is already present, and
                    // the existing container stays in place.
                    var providerMediaStore = HostServiceProvider.CreateMediaStoreServices(this);
                    if (!_providers.TryAdd(ProductTypes.MediaStore, providerMediaStore))
                    {
                        writer?.Write(null, "Failed to add Hosted Collection Push-To service to a collection.", "{A3E6357E-62FC-4A56-99D0-4AB538A11C65}");
                    }

                    writer?.Write(null, "Hosted Collection Push-To service is initialized successfully.", "{861B7370-3B58-4B0B-8CE6-A6E2E9475FBA}");
                }
                catch (Exception ex)
                {
                    writer?.Write(ex, "Failed to initialize Hosted Collection Push-To service.", "{8FAB094A-3FCA-4169-A73E-6B4390DD1EAB}");
                }
            });

            //Host Exchange Push To
            Task.Factory.StartNew(() =>
            {
                try
                {
                    writer?.Write(null, "Initializing Exchange Push-To service...", "{D7E9DB31-E4A3-410F-98E2-710002909E38}");

                    // Same steps as the MediaStore task, under the Exchange key.
                    var providerExchange = HostServiceProvider.CreateExchangeServices(this);
                    if (!_providers.TryAdd(ProductTypes.Exchange, providerExchange))
                    {
                        writer?.Write(null, "Failed to add Exchange Push-To service to a collection.", "{C6CA4297-2B9F-4F89-9258-3BE472DB91FF}");
                    }

                    writer?.Write(null, "Exchange Push-To service is initialized successfully.", "{2872F3CD-9B91-498C-895D-1A3D3CF70BDD}");
                }
                catch (Exception ex)
                {
                    writer?.Write(ex, "Failed to initialize Exchange Push-To service.", "{A6822D40-327A-4F1D-9383-589E50289B1F}");
                }
            });

            //Host Workspace Push To
            Task.Factory.StartNew(() =>
            {
                try
                {
                    writer?.Write(null, "Initializing Workspace Push-To service...", "{2F192AA2-1406-4CB0-BDFB-A945ABB567EC}");

                    // Same steps as the MediaStore task, under the Workspace key.
                    var providerWorkspace = HostServiceProvider.CreateWorkspaceServices(this);
                    if (!_providers.TryAdd(ProductTypes.Workspace, providerWorkspace))
                    {
                        writer?.Write(null, "Failed to add Workspace Push-To service to a collection.", "{6DBBE480-02C5-4685-A5DA-B8ABEFBEF327}");
                    }

                    writer?.Write(null, "Workspace Push-To service is initialized successfully.", "{D1590321-F779-4613-8DB2-096CCBFFA09E}");
                }
                catch (Exception ex)
                {
                    writer?.Write(ex, "Failed to initialize Workspace Push-To service.", "{C9AD2A08-2DC1-4A65-B0FA-260B17A46D38}");
                }
            });

            //Host Publisher notification service
            Task.Factory.StartNew(() =>
            {
                try
                {
                    writer?.Write(null, "Initializing Publisher Server Notification service...", "{EA99EC60-5FC9-479F-B162-92569381EB54}");

                    // The general services receive the _providers dictionary itself, not a copy.
                    // Product containers that the other tasks add later are therefore visible to
                    // them.
                    var providerGeneral = HostServiceProvider.CreateGeneralServices(this, _providers);
                    var fixedGeneralServerUri = new Uri(serverUri, GeneralServicePath);

                    var service = new GeneralDownloadService(providerGeneral);
                    // This ServiceHost overload serves the single given instance for every call,
                    // and WCF accepts that only when the service class is marked single-instance.
                    generalHost = new ServiceHost(service, fixedGeneralServerUri);
                    generalHost.Open();

                    writer?.Write(null, string.Format("Publisher Server Notification service is listening at {0}", fixedGeneralServerUri), "{EA99EC60-5FC9-479F-B162-92569381EB54}");

                }
                catch (Exception ex)
                {
                    writer?.Write(ex, "Failed to initialize Publisher server notification service.", "{CA9839AE-4E3F-486A-B367-8DD1DD8BFFA4}");
                }
            });
        }

        private void StopGeneralHosting(TimeSpan timeout)
        {
            try
            {
                if (generalHost != null)
                {
                    // Close waits up to the timeout for open calls to finish. The field is cleared
                    // only if Close returns without throwing.
                    generalHost.Close(timeout);
                    generalHost = null;
                }
            }
            catch (Exception ex)
            {
                this.GetService<IWriter>().Write(ex, null, "{07E688C9-23C4-4686-96EE-39E8EEB0CAEF}");
            }
        }
        #endregion
    }
}
