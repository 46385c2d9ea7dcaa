/*
 * Reads the server address, port and one on/off switch per host from application settings, then
 * asks CvNetEx whether this machine is the local library server. Only for that machine does it
 * build a shared service container and start each enabled local host. Every host is given the same
 * net.tcp address, made from the server IP and port. Static fields carry the results of
 * InitializeParameters into SetupAcceleratorLocalHost, so InitializeLocalHosts must run them in
 * that order. A separate entry point starts a ServiceHostApplication with a fixed host id and
 * returns whether hosting started.
 */
using System;
using System.ComponentModel.Design;
using System.ServiceModel;

using ElvaRia.Upload.Accelerate.HostLogic.Controllers;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Accelerate.Services;

namespace ElvaRia.Upload.Accelerate.HostLogic
{
    /// <summary>
    /// <para>
    /// This class is the main class for initializing local hosts.
    /// </para>
    /// </summary>
    public static class HostServiceInitializer
    {
        #region Fields

        /// <summary>
        /// Each flag copies one setting and decides whether one host is created in
        /// SetupAcceleratorLocalHost; all of them are assigned only in InitializeParameters.
        /// </summary>
        private static bool enableFileSearchHost;
        private static bool enableSimpleSettingHost;
        private static bool enableSyncReportHost;
        private static bool enableLibrarySyncDataNotification;
        private static bool enableSyncFileDistributionHost;
        private static bool enableLibraryDataHost;

        /// <summary>
        /// Set from CvNetEx.IsLocalLibraryServer. It gates the whole host setup and also chooses
        /// how a missing server IP is looked up.
        /// </summary>
        private static bool isLocalServer;
        /// <summary>
        /// Address handed to every host as ServerUri. When no server IP can be found it keeps its
        /// earlier value, which is null before the first successful assignment.
        /// </summary>
        private static Uri hostUri;

        #endregion

        #region Public Methods

        /// <summary>
        /// <para>
        /// Initialize all local hosts.
        /// </para>
        /// </summary>
        public static void InitializeLocalHosts(IDisplayer displayer)
        {
            // Must come first, because the check below and the host setup read the static fields
            // it fills.
            InitializeParameters();

            // On a machine that is not the local library server, no host is created and the
            // displayer is never touched.
            if (isLocalServer)
            {
                // Means this machine is configured for host local COSA services
                SetupAcceleratorLocalHost(displayer);
            }
        }

        /// <summary>
        /// Start the instance as server with service host:
        /// For remote control service to get service host status.
        /// </summary>
        public static bool StartInstanceAsServerService()
        {
            // Kept in the static serverServiceHost so the host outlives this call; each call
            // replaces the instance stored by an earlier one.
            serverServiceHost = new ServiceHostApplication(null);
            serverServiceHost.HostId = "Global\\{56BFE88A-E991-47F7-BAA0-27468C35A83D}";

            // The caller gets whatever StartHosting reports as the result of starting.
            return serverServiceHost.StartHosting();
        }

        #endregion

        #region Private Methods

        private static void InitializeParameters()
        {
            // An IP entered in settings takes precedence; discovery through CvNetEx happens only
            // when this value is null or empty.
            string serverIp        = Properties.Settings.Default.IFileRepositoryServiceIp;            
            int ifileRepositoryServicePort = Properties.Settings.Default.IFileRepositoryServicePort;

            // The using block disposes the CvNetEx instance once the server check and any IP
            // lookup are done.
            using (ElvaRiaPackageUtil.CvNetEx cvnet = new ElvaRiaPackageUtil.CvNetEx())
            {
                isLocalServer = cvnet.IsLocalLibraryServer();

                if (string.IsNullOrEmpty(serverIp))
                {
                    // The local server uses its own address; any other machine asks for the remote
                    // server's IP.
                    if (isLocalServer)
                    {
                        serverIp = cvnet.GetLocalServerIp().ToString();
                    }
                    else
                    {
                        serverIp = cvnet.GetRemoteServerIP();
                    }                    
                }
            }

            // If both the setting and discovery give an empty value, no URI is built here.
            if (!string.IsNullOrEmpty(serverIp))
            {
                hostUri = GetHostUri(serverIp, ifileRepositoryServicePort);
            }

            // The flags are re-read on every call, so setting changes apply the next time hosts
            // are initialized.
            enableFileSearchHost               = Properties.Settings.Default.EnableFileSearchHost;
            enableSimpleSettingHost            = Properties.Settings.Default.EnableSimpleSettingHost;
            enableSyncReportHost               = Properties.Settings.Default.EnableSyncReportHost;
            enableLibrarySyncDataNotification  = Properties.Settings.Default.EnableLibrarySyncDataNotification;
            enableSyncFileDistributionHost     = Properties.Settings.Default.EnableSyncFileDistributionHost;
            enableLibraryDataHost              = Properties.Settings.Default.EnableLibraryFileDataHost;
        }
        // Initialize the server as local service (with WCF): 
        private static void SetupAcceleratorLocalHost(IDisplayer displayer)
        {
            ServiceContainer serviceContainer = null;

            // Displayer is set on the static provider only while IntializeServices runs. The
            // finally block clears it even if that call throws; the exception still propagates and
            // no host is started.
            try
            {
                ServerServiceProvider.Displayer = displayer;
                ServerServiceProvider.IntializeServices(null);
                serviceContainer = ServerServiceProvider.Services;
            }
            finally
            {
                ServerServiceProvider.Displayer = null;
            }

            // The displayer is optional; when it is null, every progress message below is skipped.
            if (displayer != null)
            {
                displayer.Message = "Starting COSA hosting...";
            }

            // Setup Content Search local host:
            if (enableFileSearchHost)
            {
                // Every host gets the shared container, the same hostUri and its own fixed HostId;
                // only the class and the id differ between the blocks.
                FileSearcherLocalHost searcherHost = new FileSearcherLocalHost(serviceContainer)
                {
                    ServerUri = hostUri,
                    HostId = "Global\\{6E7C494E-6EC4-4F9C-9195-5BB9C8956189}"
                };
                
                // The host is registered under its own type before it starts, so code holding the
                // container can look it up while StartHosting runs.
                serviceContainer.AddService(typeof(FileSearcherLocalHost), searcherHost);

                if (displayer != null)
                {
                    displayer.Message = "Starting file search host...";
                }

                // The message is set just before starting, so the displayer names the host that is
                // currently starting. Hosts start in the fixed order of these blocks.
                searcherHost.StartHosting();
            }

            // Setup Simple Setting local host:
            if (enableSimpleSettingHost)
            {
                SimpleSettingLocalHost settingHost = new SimpleSettingLocalHost(serviceContainer)
                {
                    ServerUri = hostUri,
                    HostId = "Global\\{3212B35C-B495-46DA-B570-4088B78A5E0D}"
                };

                serviceContainer.AddService(typeof(SimpleSettingLocalHost), settingHost);

                if (displayer != null)
                {
                    displayer.Message = "Starting simple setting host...";
                }

                settingHost.StartHosting();
            }

            // Setup the Sync Report local host
            if (enableSyncReportHost)
            {
                SyncReportLocalHost syncReportHost = new SyncReportLocalHost(serviceContainer)
                {
                    ServerUri = hostUri,
                    HostId = "Global\\{ACD9A2F9-7C3C-4D42-B251-AFFEA86433A6}"
                };

                serviceContainer.AddService(typeof(SyncReportLocalHost), syncReportHost);

                if (displayer != null)
                {
                    displayer.Message = "Starting sync report host...";
                }

                syncReportHost.StartHosting();
            }

            // Setup the Library Sync Data Notification local host
            if (enableLibrarySyncDataNotification)
            {
                SyncDataNotificationLocalHost dataNotifyHost = new SyncDataNotificationLocalHost(serviceContainer)
                {
                    ServerUri = hostUri,
                    HostId = "Global\\{A07717A5-1CD4-40F0-8B28-199CA6E75377}"
                };

                serviceContainer.AddService(typeof(SyncDataNotificationLocalHost), dataNotifyHost);

                if (displayer != null)
                {
                    displayer.Message = "Starting data change notification host...";
                }

                dataNotifyHost.StartHosting();
            }

            // Setup the COSA Library Sync File Distribution local host
            if (enableSyncFileDistributionHost)
            {
                SyncFileDistributionHost syncFileDistHost = new SyncFileDistributionHost(serviceContainer)
                {
                    ServerUri = hostUri,
                    HostId = "Global\\{0CB3ACDE-6FB3-4BAD-9026-ABDFBBF6ED14}"
                };

                serviceContainer.AddService(typeof(SyncFileDistributionHost), syncFileDistHost);

                if (displayer != null)
                {
                    displayer.Message = "Starting sync file distribution host...";
                }

                syncFileDistHost.StartHosting();
            }

            // Setup the COSA Library File Data local host
            if (enableLibraryDataHost)
            {
                FileDataLocalHost fileDataHost = new FileDataLocalHost(serviceContainer)
                {
                    ServerUri = hostUri,
                    HostId = "Global\\{42A7C3BA-1C89-4AE8-99A5-8AC21427716B}"
                };

                serviceContainer.AddService(typeof(FileDataLocalHost), fileDataHost);

                if (displayer != null)
                {
                    displayer.Message = "Starting library file host...";
                }

                fileDataHost.StartHosting();
            }
        }

        private static Uri GetHostUri(string serverIp, int hostPort)
        {
            string uriString = string.Format("{0}://{1}:{2}", Uri.UriSchemeNetTcp, serverIp, hostPort);

            return new Uri(uriString);
        }

        #endregion

        #region attributes

        /// <summary>
        /// Assigned only by StartInstanceAsServerService; the local hosts are kept in the service
        /// container, not in this field.
        /// </summary>
        private static ServiceHostApplication serverServiceHost = null;

        #endregion

    }
}
