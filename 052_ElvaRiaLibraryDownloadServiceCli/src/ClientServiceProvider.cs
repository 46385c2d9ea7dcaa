/*
 * Builds the client's service container. It works out the download server's net.tcp address, then
 * registers a log writer, the record, download and progress managers, and four model controllers.
 * Each component gets the new container itself as its parent provider, so it can find its
 * siblings, and anything in the caller's provider, by type lookup.
 */
namespace ElvaRia.Library.DownloadService.Client
{
    using System;
    using ElvaRia.Library.DownloadService.Client.Controllers;
    using ElvaRia.Library.DownloadService.Client.Properties;

    public static class ClientServiceProvider
    {
        /// <summary>
        /// The returned container has parentProvider as its parent, so lookups it can't satisfy
        /// fall through to that parent, as ServiceContainer does.
        /// </summary>
        public static System.ComponentModel.Design.ServiceContainer CreateServices(IServiceProvider parentProvider)
        {
            // Resolved once here, so the record and download managers both receive this same URI.
            Uri hostUri = GetHostUri();

            // create service container
            System.ComponentModel.Design.ServiceContainer services = new System.ComponentModel.Design.ServiceContainer(parentProvider);

            // add writer service
            IWriter writer = new LogWriter();
            services.AddService(typeof(IWriter), writer);

            IRecordManager recordManager = ClientRecordManagerFactory.CreateGeneralRecordManager(services, hostUri);
            services.AddService(typeof(IRecordManager), recordManager);

            IDownloadManager downloadManager = ClientDownloadManagerFactory.CreateGeneralDownloadManager(services, hostUri);
            services.AddService(typeof(IDownloadManager), downloadManager);

            IRecordProgressManager progressManager = ClientRecordProgressManagerFactory.CreateRecordProgressManager(services);
            services.AddService(typeof(IRecordProgressManager), progressManager);

            #region Controllers

            // RecordItemModelController
            RecordItemModelController recordItemModelController = new RecordItemModelController(services);
            // Controllers are registered under their concrete class, so they are looked up by that
            // type; RecordItemCollectionSetModelController finds
            // RecordItemCollectionModelController this way.
            services.AddService(typeof(RecordItemModelController), recordItemModelController);

            // RecordItemProgressmodelController
            RecordItemProgressModelController progressModelController = new RecordItemProgressModelController(services);
            services.AddService(typeof(RecordItemProgressModelController), progressModelController);

            // RecordItemCollectionModelController
            RecordItemCollectionModelController modelController = new RecordItemCollectionModelController(services);
            services.AddService(typeof(RecordItemCollectionModelController), modelController);

            // RecordItemCollectionSetModelController
            RecordItemCollectionSetModelController collection = new RecordItemCollectionSetModelController(services);
            services.AddService(typeof(RecordItemCollectionSetModelController), collection);

            #endregion

            return services;
        }

        /// <summary>
        /// Uses the local server's IP when this machine is the library server. Otherwise it uses
        /// the remote server IP reported by CvNetEx, falling back to the DownloadServerAddress
        /// setting when that is null or empty. The port always comes from DownloadServerPort.
        /// </summary>
        private static Uri GetHostUri()
        {
            string serverIp = null;
            using (ElvaRiaPackageUtil.CvNetEx libMgr = new ElvaRiaPackageUtil.CvNetEx())
            {
                if (libMgr.IsLocalLibraryServer())
                {
                    serverIp = libMgr.GetLocalServerIp().ToString();
                }
                else
                { 
                    serverIp = libMgr.GetRemoteServerIP();
                    if (String.IsNullOrEmpty(serverIp))
                    {
                        serverIp = ElvaRia.Library.DownloadService.Client.Properties.Settings.Default.DownloadServerAddress;
                    }
                }
            }
            int hostPort = ElvaRia.Library.DownloadService.Client.Properties.Settings.Default.DownloadServerPort;

            return GetHostUri(serverIp, hostPort);
        }

        private static Uri GetHostUri(string serverIp, int hostPort)
        {
            // Example: host srv and port 8000 give a net.tcp URI whose authority is srv:8000. A
            // host string the Uri constructor can't parse makes it throw UriFormatException.
            return new Uri(string.Format("{0}://{1}:{2}", Uri.UriSchemeNetTcp, serverIp, hostPort));
        }
    }
}
