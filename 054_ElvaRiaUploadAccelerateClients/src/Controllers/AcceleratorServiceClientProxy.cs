/*
 * Wraps the generated accelerator service client so it can be built from a host address and torn
 * down without throwing. The constructor gives the WCF base class a binding from ClientBindings
 * and an address derived from hostUri, then creates a ServiceContainer chained to the caller's
 * provider. Dispose aborts a faulted channel and closes a healthy one, falling back to Abort if
 * Close throws. Failures are logged through an ILogWriter resolved from that container.
 */
using System;
using System.ComponentModel.Design;
using System.ServiceModel;

using ElvaRia.Upload.Accelerate.Clients.AcceleratorService;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Accelerate.Clients.Controllers {
    internal class AcceleratorServiceClientProxy : AcceleratorServiceClient, IDisposable, System.IServiceProvider {
        const string ENDPOINT_CONFIGURE_NAME = "IAcceleratorService";
        const string ENDPOINT_SERVICE_PATH = "AcceleratorService/";

        bool disposed;
        ServiceContainer services;

        #region IDisposable Members
        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Every step has its own try block, so a failed close, a missing logger or a failing
        /// container never escapes Dispose. The disposing flag is not read, so the finalizer runs
        /// the same teardown.
        /// </summary>
        protected virtual void Dispose(bool disposing) {
            if (!disposed) {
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

                try {
                    if (services != null)
                        services.Dispose();
                } catch { }

                disposed = true;
            }
        }
        /// <summary>
        /// Lookups go to the container first and then, as ServiceContainer does, to the parent
        /// provider. Until the constructor body has run there is no container, and the method
        /// returns null.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType) {
            if (services != null)
                return services.GetService(serviceType);

            return null;
        }
        #endregion




        public AcceleratorServiceClientProxy(IServiceProvider parentProvider, Uri hostUri)
            : base(ClientBindings.Create(ENDPOINT_CONFIGURE_NAME), new EndpointAddress(GetServicePath(hostUri))) {

            services = new ServiceContainer(parentProvider);
        }

        ~AcceleratorServiceClientProxy() {
            Dispose(false);
        }

        /// <summary>
        /// These helpers are static because they run inside the base-constructor call, before any
        /// instance state exists.
        /// </summary>
        static Uri GetServiceUri(Uri hostUri) {
            return ElvaRia.Upload.Accelerate.Services.ServiceAddresses.Get(hostUri, ENDPOINT_SERVICE_PATH);
        }

        static string GetServicePath(Uri hostUri) {
            Uri serviceUri = GetServiceUri(hostUri);
            return serviceUri.AbsoluteUri;
        }
    }
}
