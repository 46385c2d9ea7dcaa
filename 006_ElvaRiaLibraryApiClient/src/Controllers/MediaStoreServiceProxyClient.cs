/*
 * Wraps a WCF ClientBase channel for IMediaStoreService. Binding and contract come from the named
 * endpoint configuration, and the address comes from resolving MediaStoreService/ against the host
 * URI. Each service operation opens an OperationContextScope on the inner channel and forwards to
 * Channel. The class is also an IServiceProvider over a child ServiceContainer. Disposal closes or
 * aborts the channel first, then disposes that container.
 */
using System;
using System.ComponentModel.Design;
using System.IO;
using System.ServiceModel;

namespace ElvaRia.Library.Api.Client.Controllers
{
    internal class MediaStoreServiceProxyClient : ClientBase<IMediaStoreService>, IDisposable, IServiceProvider, IMediaStoreService
    {
        private const string ENDPOINT_CONFIGURE_NAME = "IMediaStoreServiceEndPoint";
        private const string ENDPOINT_SERVICE_PATH = "MediaStoreService/";

        private bool disposed;
        private ServiceContainer services;

        #region Client registration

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
                    // Close on a faulted channel throws, so a faulted channel is aborted instead,
                    // which tears it down at once.
                    if (State == CommunicationState.Faulted)
                        Abort();
                    else
                        Close();
                }
                catch { } //It is not always able to cleanup the service, so we need to catch all exceptions. 

                try
                {
                    services.Dispose();
                }
                catch { } //It is not always able to cleanup the service, so we need to catch all exceptions. 

                disposed = true;
            }
        }

        object IServiceProvider.GetService(Type serviceType)
        {
            return services != null ? services.GetService(serviceType) : null;
        }

        string IMediaStoreService.GetApiVersion()
        {
            // The scope makes an OperationContext for this channel current during the call and
            // restores the previous one when disposed.
            using (OperationContextScope scope = new OperationContextScope(InnerChannel))
            {
                return Channel.GetApiVersion();
            }
        }

        MediaStoreCustomerInfo IMediaStoreService.GetCustomerInfo(string activationCode)
        {
            using (OperationContextScope scope = new OperationContextScope(InnerChannel))
            {
                return Channel.GetCustomerInfo(activationCode);
            }
        }

        Stream IMediaStoreService.GetCdvlDataStream(string assetId)
        {
            using (OperationContextScope scope = new OperationContextScope(InnerChannel))
            {
                return Channel.GetCdvlDataStream(assetId);
            }
        }

        long IMediaStoreService.GetDataContentSize(string assetId)
        {
            using (OperationContextScope scope = new OperationContextScope(InnerChannel))
            {
                return Channel.GetDataContentSize(assetId);
            }
        }

        #endregion

        #region Constructors

        /// <summary>
        /// The configuration name supplies binding and contract, and GetServicePath supplies the
        /// absolute address string.
        /// </summary>
        public MediaStoreServiceProxyClient(IServiceProvider parentProvider, Uri hostUri)
			: base(ENDPOINT_CONFIGURE_NAME, GetServicePath(hostUri))
        {
			services = new ServiceContainer(parentProvider);
        }

        ~MediaStoreServiceProxyClient()
        {
            Dispose(false);
        }

        #endregion

        #region Helpers

        private static Uri GetServiceUri(Uri hostUri)
        {
            // Resolution follows relative-URI rules: a host path of /app/ yields
            // /app/MediaStoreService/, while /app without the trailing slash yields
            // /MediaStoreService/.
            return new Uri(hostUri, ENDPOINT_SERVICE_PATH);
        }

        private static string GetServicePath(Uri hostUri)
        {
			Uri servicePath = GetServiceUri(hostUri);
			return servicePath.AbsoluteUri;
		}
        #endregion
    }
}
