/*
 * Owns a ServiceContainer chained to the parent provider and answers lookups through
 * IServiceProvider; a service not registered here is looked up in the parent. Dispose releases the
 * container once and swallows its errors. Schedule resolves an ILibraryScheduler and an
 * ILibraryContentDeleter from this provider.
 */
using System;
using System.Runtime.Serialization.Json;
using System.ComponentModel.Design;

using ElvaRia.Library.Components;
using ElvaRia.Library.Components.Host;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.Components.Host.Controllers.LibraryBinaryDeletion
{
    internal class LibraryBinaryContentDeletionScheduleManager : IDisposable, IServiceProvider
    {
        bool disposed;
        ServiceContainer services;
        
        public void Dispose ()
        {
            Dispose (true);
            GC.SuppressFinalize (this);
        }
        
        /// <summary>
        /// The disposed flag turns later calls into no-ops.
        /// </summary>
        protected virtual void Dispose (bool disposing)
        {
            if (!disposed) {
                try {
                    services.Dispose ();
                } catch {
                }
                disposed = true;
            }
        }
        
        object IServiceProvider.GetService (Type serviceType)
        {
            if (services != null)
                return services.GetService (serviceType);
            else
                return null;
        }
        
        public LibraryBinaryContentDeletionScheduleManager (IServiceProvider parentProvider)
        {
            services = new ServiceContainer (parentProvider);
        }
        
        ~LibraryBinaryContentDeletionScheduleManager ()
        {
            Dispose (false);
        }
        
        public void Schedule (int interval)
        {
            var scheduler = this.GetService<ILibraryScheduler> ();
            var deleteManager = this.GetService<ILibraryContentDeleter> ();
        }
    }
}
