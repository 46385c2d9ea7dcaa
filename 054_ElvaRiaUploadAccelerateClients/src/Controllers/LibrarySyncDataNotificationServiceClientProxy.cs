/*
 * Duplex client for the library sync data notification service. The caller's InstanceContext
 * receives the service's callbacks, and RegisterClient and UnregisterClient go over the channel.
 * The binding comes from ClientBindings and the address from hostUri plus the notification service
 * path. Dispose aborts a faulted channel, or else closes it with the binding's own close timeout,
 * falling back to Abort. Errors are logged through an ILogWriter resolved from a ServiceContainer
 * chained to the parent provider.
 */
using System;
using System.ComponentModel.Design;
using System.ServiceModel;

using ElvaRia.Upload.Accelerate.Clients.LibrarySyncDataNotificationService;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Accelerate.Clients.Controllers {
    internal class LibrarySyncDataNotificationServiceClientProxy : NotificationServiceClient, IDisposable, System.IServiceProvider {
        const string ENDPOINT_CONFIGURE_NAME = "LibrarySyncDataNotificationService";
        const string ENDPOINT_SERVICE_PATH = "LibrarySyncDataNotificationService/";

        bool disposed;
        ServiceContainer services;

        #region IDisposable Members
        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) {
            if (!disposed) {
                // Abort is used because closing a faulted channel would throw and leave it open.
                if (ChannelState.IsFaulted(this)) {
                    try {
                        this.Abort();
                    } catch (Exception ex) {
                        try
                        {
                            ILogWriter log = this.GetService<ILogWriter>();
                            log.WriteError(ex, null, "{2DABD04C-4BDE-475D-AF21-FD5AB91EDFDD}");
                        }
                        catch { }
                    }
                } else {
                    // The cast is needed because ClientBase exposes the Close(TimeSpan) overload
                    // only through ICommunicationObject.
                    try {
                        ((ICommunicationObject)this).Close(this.Endpoint.Binding.CloseTimeout); // Mono's Close() ignores the binding's close timeout
                    } catch (Exception ex) {
                        // A close that failed or timed out may leave the channel half open, so it
                        // is aborted before the error is logged.
                        try {
                            Abort();
                        } catch { }
                        try
                        {
                            ILogWriter log = this.GetService<ILogWriter>();
                            log.WriteError(ex, null, "{8D563E22-6DCE-4EBF-8AC1-153957305D09}");
                        }
                        catch { }
                    }
                }

                try
                {
                    if (services != null)
                        services.Dispose();
                }
                catch { }

                // Marked only after the channel and container are handled. A later Dispose call is
                // then a no-op.
                disposed = true;
            }
        }
        /// <summary>
        /// Falls back through the container to the parent provider; it returns null before the
        /// container exists.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType) {
            if (services != null)
                return services.GetService(serviceType);

            return null;
        }
        #endregion




        /// <summary>
        /// callbackInstance is handed to DuplexClientBase so that callbacks from the service reach
        /// the object it wraps. This proxy's Dispose does not close that context.
        /// </summary>
        public LibrarySyncDataNotificationServiceClientProxy(IServiceProvider parentProvider, InstanceContext callbackInstance, Uri hostUri)
            : base(callbackInstance, ClientBindings.Create(ENDPOINT_CONFIGURE_NAME), new EndpointAddress(GetServicePath(hostUri))) {

            services = new ServiceContainer(parentProvider);
        }

        ~LibrarySyncDataNotificationServiceClientProxy() {
            Dispose(false);
        }

        static Uri GetServiceUri(Uri hostUri) {
            return ElvaRia.Upload.Accelerate.Services.ServiceAddresses.Get(hostUri, ENDPOINT_SERVICE_PATH);
        }

        static string GetServicePath(Uri hostUri) {
            Uri serviceUri = GetServiceUri(hostUri);
            return serviceUri.AbsoluteUri;
        }
    }
}
