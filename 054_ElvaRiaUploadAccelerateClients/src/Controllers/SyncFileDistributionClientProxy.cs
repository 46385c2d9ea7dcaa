/*
 * Wraps a generated duplex WCF client for a file distribution service so its channel is shut down
 * properly and it can supply services from its own container. The constructor takes the binding
 * from a named configuration and builds the endpoint address from a host URI plus a fixed relative
 * path. It then creates a ServiceContainer chained to the caller's provider. Dispose closes the
 * channel within the binding's close timeout, or aborts it if the channel is faulted or closing
 * fails. It logs errors through an ILogWriter resolved from that container, then disposes the
 * container; the finalizer runs the same cleanup.
 */
using System;
using System.ServiceModel;
using System.ComponentModel.Design;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Accelerate.Clients.Controllers
{
    internal class SyncFileDistributionClientProxy : Clients.LibrarySyncFileDistributionService.FileDistributionServiceClient, IDisposable, IServiceProvider
    {
        // Methods

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            // The flag makes any later call do nothing, so the channel and container are released
            // at most once.
            if (!this.disposed)
            {
                // A faulted channel cannot be closed gracefully, so it is aborted instead.
                if (ChannelState.IsFaulted(this))
                {
                    try
                    {
                        base.Abort();
                    }
                    catch (Exception exception)
                    {
                        // Failures while logging are swallowed so they do not escape Dispose.
                        try
                        {
                            ILogWriter log = this.GetService<ILogWriter>();
                            log.WriteError(exception, null, "{A772FCE3-D18D-4775-9864-993200EA5439}");
                        }
                        catch
                        {
                        }
                    }
                }
                else
                {
                    try
                    {
                        ((ICommunicationObject)this).Close(base.Endpoint.Binding.CloseTimeout); // Mono's Close() ignores the binding's close timeout
                    }
                    catch (Exception exception)
                    {
                        // If Close throws, the channel is aborted so it is still released before
                        // the error is logged.
                        try
                        {
                            base.Abort();
                        }
                        catch
                        {
                        }
                        try
                        {
                            ILogWriter log = this.GetService<ILogWriter>();
                            log.WriteError(exception, null, "{885A1E6A-7957-4F57-82E0-0065C3BCC777}");
                        }
                        catch
                        {
                        }
                    }
                }
                try
                {
                    if (this.services != null)
                    {
                        this.services.Dispose();
                    }
                }
                catch
                {
                }
                this.disposed = true;
            }
        }

        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services == null)
            {
                return null;
            }
            // The container falls back to the parent provider given to the constructor for
            // services it does not hold itself.
            return this.services.GetService(serviceType);
        }

        // Constructors

        public SyncFileDistributionClientProxy(IServiceProvider parentProvider, InstanceContext callbackInstance, Uri hostUri)
            : base(callbackInstance, ClientBindings.Create(ENDPOINT_CONFIGURE_NAME), new EndpointAddress(GetServicePath(hostUri)))
        {
            this.services = new ServiceContainer(parentProvider);
        }

        ~SyncFileDistributionClientProxy()
        {
            this.Dispose(false);
        }

        // Methods

        private static Uri GetServiceUri(Uri hostUri)
        {
            return ElvaRia.Upload.Accelerate.Services.ServiceAddresses.Get(hostUri, ENDPOINT_SERVICE_PATH);
        }

        private static string GetServicePath(Uri hostUri)
        {
            Uri uri = GetServiceUri(hostUri);
            // EndpointAddress takes the address as a string, so the resolved Uri is passed in its
            // absolute form.
            return uri.AbsoluteUri;
        }

        // Fields
        private const string ENDPOINT_CONFIGURE_NAME = "LibrarySyncFileDistributionService";
        private const string ENDPOINT_SERVICE_PATH = @"LibrarySyncFileDistributionService/";
        private bool disposed;
        private ServiceContainer services;
    }


}
