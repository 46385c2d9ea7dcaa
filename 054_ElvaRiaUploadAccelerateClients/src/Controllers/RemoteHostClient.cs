using System;
using System.ComponentModel.Design;
using System.IO;

namespace ElvaRia.Upload.Accelerate.Clients.Controllers
{
    /// <summary>
    /// Base of the clients of the COSA host at hostUri: a service container over the parent
    /// provider, disposed with the client (also from the finalizer).
    /// </summary>
    internal abstract class RemoteHostClient : IDisposable, IServiceProvider
    {
        private bool disposed;
        private ServiceContainer services;
        protected readonly Uri hostUri;

        protected RemoteHostClient(IServiceProvider parentProvider, Uri hostUri)
        {
            this.services = new ServiceContainer(parentProvider);
            this.hostUri = hostUri;
        }

        ~RemoteHostClient()
        {
            Dispose(false);
        }

        /// <summary>
        /// The stream that proxy reads, closing the proxy when it is closed; the proxy is closed at
        /// once when reading fails, or when it reads no stream and noStreamIsNull asks for null then.
        /// </summary>
        protected static Stream ReadThrough<TProxy>(TProxy proxy, Func<TProxy, Stream> read, bool noStreamIsNull = false) where TProxy : IDisposable
        {
            try
            {
                Stream stream = read(proxy);
                if (stream != null || !noStreamIsNull)
                    return new ProxyOwnedStream(stream, proxy);
                proxy.Dispose();
                return null;
            }
            catch
            {
                proxy.Dispose();
                throw;
            }
        }

        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
                return services.GetService(serviceType);
            return null;
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Frees what the client holds, once, before its services are disposed.
        /// </summary>
        protected virtual void DisposeClient(bool disposing)
        {
        }

        private void Dispose(bool disposing)
        {
            if (!disposed)
            {
                DisposeClient(disposing);
                try { services.Dispose(); }
                catch { }
                disposed = true;
            }
        }
    }
}
