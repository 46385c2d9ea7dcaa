/*
 * Acts as a WCF client for the library utility service, passing version lookups and update-info
 * requests through the channel that ClientBase builds from its default endpoint configuration.
 * Disposal first closes or aborts that channel, then releases the service container.
 */
using ElvaRia.Library.Api.Client.Models;
using ElvaRia.Library.Api.Client.Utilities;
using System;
using System.ComponentModel.Design;
using System.ServiceModel;
using System.ServiceModel.Web;

namespace ElvaRia.Library.Api.Client.Controllers
{
    internal class LibraryUtilityServiceProxyClient : ClientBase<ILibraryUtilityService>, IDisposable, IServiceProvider, ILibraryUtilityService
    {
        private bool disposed = false;
        ServiceContainer services;

        public LibraryUtilityServiceProxyClient(IServiceProvider parentProvider)
        {
            // The implicit base() call means the endpoint comes from configuration for the
            // ILibraryUtilityService contract.
            services = new ServiceContainer(parentProvider);
        }

        /// <summary>
        /// Dispose
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// dispose
        /// </summary>
        /// <param name="disposing"></param>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    // Close throws on a faulted channel, so a faulted one is aborted instead.
                    // Errors from either path are swallowed so that disposal still reaches the
                    // container.
                    if (this.State == CommunicationState.Faulted)
                    {
                        this.Abort();
                    }
                    else
                    {
                        // closing connection
                        this.Close();
                    }
                }
                catch { }

                try { this.services.Dispose(); }
                catch { }

                this.disposed = true;
            }
        }

        /// <summary>
        /// Destroyer
        /// </summary>
        ~LibraryUtilityServiceProxyClient()
        {
            // The finalizer also closes or aborts the channel, because Dispose(bool) ignores its
            // argument.
            this.Dispose(false);
        }

        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }

            return null;
        }

        string ILibraryUtilityService.GetApiVersion()
        {
            return Channel.GetApiVersion();
        }

        string ILibraryUtilityService.GetLatestVersion()
        {
            string clientVersion = null;
            
            // Only this method checks Channel for null and returns null in that case; the other
            // two call it directly.
            if (Channel != null)
            {
                clientVersion = Channel.GetLatestVersion();
            }
            return clientVersion;
        }

        LibraryUpdateInfo ILibraryUtilityService.GetLibraryUpdateInfo(string version, string product, string country, string activationCode)
        {
            // All four arguments pass to the service unchanged.
            return Channel.GetLibraryUpdateInfo(version, product, country, activationCode);
        }
    }
}
