/*
 * Connects to the sync report service at an address derived from hostUri and closes that
 * connection in a way that never throws out of Dispose. The binding is chosen from ClientBindings
 * by the report service's configuration name. Failures while aborting or closing are written to an
 * ILogWriter found through a ServiceContainer that falls back to the parent provider. The
 * container is released only after the channel.
 */
using System;
using System.ComponentModel.Design;
using System.ServiceModel;

using ElvaRia.Upload.Accelerate.Clients.AcceleratorSyncReportService;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Accelerate.Clients.Controllers {
    internal class AcceleratorSyncReportServiceClientProxy : AcceleratorSyncReportServiceClient, IDisposable, System.IServiceProvider {
        const string ENDPOINT_CONFIGURE_NAME = "IAcceleratorSyncReportService";
        const string ENDPOINT_SERVICE_PATH = "AcceleratorSyncReportService/";

        bool disposed;
        ServiceContainer services;

        #region IDisposable Members
        /// <summary>
        /// SuppressFinalize after an explicit teardown keeps the finalizer from running
        /// Dispose(false) a second time.
        /// </summary>
        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) {
            if (!disposed) {
                // ChannelState decides which path applies: faulted means Abort only, otherwise a
                // graceful Close.
                if (ChannelState.IsFaulted(this)) {
                    try {
                        Abort();
                    } catch (Exception ex) {
                        try {
                            ILogWriter log = this.GetService<ILogWriter>();
                            log.WriteError(ex, null, "{B465F3D2-2DE0-4AB4-8A6F-3CF1591221A6}");
                        } catch { }
                    }
                } else {
                    try {
                        Close();
                    } catch (Exception ex) {
                        try {
                            Abort();
                        } catch { }
                        try {
                            ILogWriter log = this.GetService<ILogWriter>();
                            log.WriteError(ex, null, "{754C0D35-6006-4811-9096-D57AA26BF3C9}");
                        } catch { }
                    }
                }

                // The container is released after the channel so that the logger it supplies is
                // still reachable for the close and abort errors above.
                try {
                    if (services != null)
                        services.Dispose();
                } catch { }

                disposed = true;
            }
        }
        /// <summary>
        /// Returns null when no container exists, so GetService&lt;ILogWriter&gt; callers above may
        /// get no logger. Their surrounding try blocks absorb that.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType) {
            if (services != null)
                return services.GetService(serviceType);

            return null;
        }
        #endregion




        /// <summary>
        /// ENDPOINT_CONFIGURE_NAME picks the binding built in code (ClientBindings); the
        /// address is built from hostUri.
        /// </summary>
        public AcceleratorSyncReportServiceClientProxy(IServiceProvider parentProvider, Uri hostUri)
            : base(ClientBindings.Create(ENDPOINT_CONFIGURE_NAME), new EndpointAddress(GetServicePath(hostUri))) {

            services = new ServiceContainer(parentProvider);
        }

        ~AcceleratorSyncReportServiceClientProxy() {
            Dispose(false);
        }

        static Uri GetServiceUri(Uri hostUri) {
            return ElvaRia.Upload.Accelerate.Services.ServiceAddresses.Get(hostUri, ENDPOINT_SERVICE_PATH);
        }

        /// <summary>
        /// ServiceAddresses.Get receives hostUri and the report service path. Its Uri is turned
        /// into the absolute string form that EndpointAddress accepts.
        /// </summary>
        static string GetServicePath(Uri hostUri) {
            Uri serviceUri = GetServiceUri(hostUri);
            return serviceUri.AbsoluteUri;
        }
    }
}
