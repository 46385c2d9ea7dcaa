/*
 * Client for the library file data service, which moves file data and cache data as streams. It is
 * configured by a binding that ClientBindings creates under its own configuration name and by an
 * address built from hostUri plus the service path. A ServiceContainer chained to the parent
 * provider carries the logging service. Dispose picks Abort or Close from the channel state, logs
 * any failure and never lets an exception out.
 */
using System;
using System.ComponentModel.Design;
using System.ServiceModel;

using ElvaRia.Upload.Accelerate.Clients.LibraryFileDataService;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Accelerate.Clients.Controllers {
    internal class LibraryFileDataServiceClientProxy : FileDataServiceClient, IDisposable, System.IServiceProvider {
        const string ENDPOINT_CONFIGURE_NAME = "LibraryFileDataService";
        const string ENDPOINT_SERVICE_PATH = "LibraryFileDataService/";

        bool disposed;

        ServiceContainer services;

        #region IDisposable Members
        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) {
            if (!disposed) {
                // Only a faulted channel takes this branch. A healthy one is closed gracefully
                // below so pending work can finish.
                if (ChannelState.IsFaulted(this)) {
                    try {
                        Abort();
                    } catch (Exception ex) {
                        try
                        {
                            ILogWriter log = this.GetService<ILogWriter>();
                            log.WriteError(ex, null, "{6E73E53C-B3F1-45C6-AE4E-F0FA8081274A}");
                        }
                        catch { }
                    }
                } else {
                    try {
                        // If Close throws, for example on a timeout, the catch aborts the channel
                        // and records the error. The caller never sees the exception.
                        Close();
                    } catch (Exception ex) {
                        try {
                            Abort();
                        } catch { }
                        try
                        {
                            ILogWriter log = this.GetService<ILogWriter>();
                            log.WriteError(ex, null, "{E0BB29B9-A79F-454E-AE6F-B5E37D7ED358}");
                        }
                        catch { }
                    }
                }

                // Releasing the container also drops services added to it. The parent provider is
                // not disposed here.
                try
                {
                    if (services != null)
                        services.Dispose();
                }
                catch { }

                disposed = true;
            }
        }
        /// <summary>
        /// This explicit implementation is what this.GetService&lt;ILogWriter&gt;() in Dispose
        /// resolves through.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType) {
            if (services != null)
                return services.GetService(serviceType);

            return null;
        }
        #endregion
        
        
        /// <summary>
        /// ENDPOINT_CONFIGURE_NAME picks the streamed binding built in code (ClientBindings); it follows
        /// no interface-name pattern.
        /// </summary>
        public LibraryFileDataServiceClientProxy(IServiceProvider parentProvider, Uri hostUri)
            : base(ClientBindings.Create(ENDPOINT_CONFIGURE_NAME), new EndpointAddress(GetServicePath(hostUri))) {
                
                // The container is created only after the base constructor succeeds. If that
                // constructor throws, services stays null, and the null checks in Dispose and
                // GetService cover that.
                services = new ServiceContainer(parentProvider);
        }

        ~LibraryFileDataServiceClientProxy() {
            Dispose(false);
        }

        static Uri GetServiceUri(Uri hostUri) {
            return ElvaRia.Upload.Accelerate.Services.ServiceAddresses.Get(hostUri, ENDPOINT_SERVICE_PATH);
        }

        /// <summary>
        /// Evaluated inside the base-constructor call, so the address must be computable from
        /// hostUri alone.
        /// </summary>
        static string GetServicePath(Uri hostUri) {
            Uri serviceUri = GetServiceUri(hostUri);
            return serviceUri.AbsoluteUri;
        }
    }
}
