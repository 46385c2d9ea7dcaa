/*
 * Wraps a WCF channel to the library server so callers can use ILibraryServerService as an
 * ordinary local object. The constructor takes the binding and contract from a named endpoint
 * configuration but points it at an address built from the given host URI. It also keeps a
 * ServiceContainer chained to the parent provider for service lookups. Every contract method opens
 * an OperationContextScope on the inner channel and forwards the call unchanged, returning the
 * server's result as is. Dispose closes the channel, or aborts it when closing is not possible,
 * and then releases the container.
 */
using System;
using System.ComponentModel.Design;
using System.ServiceModel;

namespace ElvaRia.Library.Components.Client.Controllers
{
    /// <summary>
    /// Data access client that allows access library database remotely.
    /// </summary>
    internal class LibraryServerServiceProxyClient
        : ClientBase<ILibraryServerService>, IDisposable, IServiceProvider,
        ILibraryServerService
    {
        /// <summary>
        /// Name of the client endpoint element that ClientBase reads from the application
        /// configuration; if no such entry exists there, construction fails.
        /// </summary>
        private const string ENDPOINT_CONFIGURE_NAME = "ILibraryServerServiceEndPoint";
        /// <summary>
        /// Relative path that GetServicePath resolves against the host URI to form the service
        /// address.
        /// </summary>
        private const string ENDPOINT_SERVICE_PATH = "";

        #region ILibraryServerService Members

        /// <summary>
        /// Every forwarding member follows this shape. The scope makes this channel's
        /// OperationContext current for the length of the call, so context set inside it travels
        /// with the request. Disposing the scope restores the previous context even when the call
        /// throws. Server faults and communication errors are not caught here and reach the caller.
        /// </summary>
        bool ILibraryServerService.IsBinaryDeletionEnabled()
        {
            using (var scopedService = new OperationContextScope(InnerChannel))
            {
                return Channel.IsBinaryDeletionEnabled();
            }
        }

        bool ILibraryServerService.IsRecordBinaryReadyToDelete(int id)
        {
            using (var scopedService = new OperationContextScope(InnerChannel))
            {
                return Channel.IsRecordBinaryReadyToDelete(id);
            }
        }

        bool ILibraryServerService.IsRecordBinaryDeleted(int id)
        {
            using (var scopedService = new OperationContextScope(InnerChannel))
            {
                return Channel.IsRecordBinaryDeleted(id);
            }
        }

        /// <summary>
        /// ids is passed on without checks; the deletion controller sends either a comma-joined
        /// record list or null when its state holds no record IDs.
        /// </summary>
        void ILibraryServerService.BeginBinaryDeletion(string ids)
        {
            using (var scopedService = new OperationContextScope(InnerChannel))
            {
                Channel.BeginBinaryDeletion(ids);
            }
        }

        void ILibraryServerService.EndBinaryDeletion()
        {
            using (var scopedService = new OperationContextScope(InnerChannel))
            {
                Channel.EndBinaryDeletion();
            }
        }

        LibraryContentDeletionState ILibraryServerService.GetBinaryDeletionStatus()
        {
            using (var scopedService = new OperationContextScope(InnerChannel))
            {
                return Channel.GetBinaryDeletionStatus();
            }
        }

        LibraryContentDeletionRecordResult ILibraryServerService.GetBinaryDeletionRecordResult(int id)
        {
            using (var scopedService = new OperationContextScope(InnerChannel))
            {
                return Channel.GetBinaryDeletionRecordResult(id);
            }
        }

        int[] ILibraryServerService.GetBinaryDeletionProcessedRecordIds(int count)
        {
            using (var scopedService = new OperationContextScope(InnerChannel))
            {
                return Channel.GetBinaryDeletionProcessedRecordIds(count);
            }
        }

        void ILibraryServerService.ResetBinaryDeletionChaptersFailedStatus()
        {
            using (var scopedService = new OperationContextScope(InnerChannel))
            {
                Channel.ResetBinaryDeletionChaptersFailedStatus();
            }
        }

        DatabaseCategoryResult ILibraryServerService.GetDatabaseCategory(int id)
        {
            using (var scopedService = new OperationContextScope(InnerChannel))
            {
                return Channel.GetDatabaseCategory(id);
            }
        }

        DatabaseCategoryResult ILibraryServerService.GetDatabaseCategoryChildCategories(int id)
        {
            using (var scopedService = new OperationContextScope(InnerChannel))
            {
                return Channel.GetDatabaseCategoryChildCategories(id);
            }
        }

        DatabaseCategoryResult ILibraryServerService.GetDatabaseCategoryChildVideos(int id)
        {
            using (var scopedService = new OperationContextScope(InnerChannel))
            {
                return Channel.GetDatabaseCategoryChildVideos(id);
            }
        }

        DatabaseRecordResult ILibraryServerService.GetDatabaseRecord(int id)
        {
            using (var scopedService = new OperationContextScope(InnerChannel))
            {
                return Channel.GetDatabaseRecord(id);
            }
        }

        DatabaseRecordResult ILibraryServerService.GetDatabaseRecordChapters(int id)
        {
            using (var scopedService = new OperationContextScope(InnerChannel))
            {
                return Channel.GetDatabaseRecordChapters(id);
            }
        }

        DatabaseChapterResult ILibraryServerService.GetDatabaseChapter(int id)
        {
            using (var scopedService = new OperationContextScope(InnerChannel))
            {
                return Channel.GetDatabaseChapter(id);
            }
        }

        #endregion

        #region IDisposable and IServiceProvider members
        /// <summary>
        /// services is created in the constructor and is released by Dispose, which also closes or
        /// aborts the channel. The disposed flag makes repeated Dispose calls do nothing.
        /// </summary>
        private bool disposed;
        private ServiceContainer services;
        /// <summary>
        /// Suppressing finalization skips the finalizer, since the cleanup it would run has already
        /// been done here.
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                // The channel is closed only on an explicit Dispose, not from the finalizer, where
                // other managed objects may already have been finalized.
                if (disposing)
                {
                    try
                    {
                        // Close on a faulted channel throws, so a faulted channel is aborted
                        // straight away instead.
                        if (State == CommunicationState.Faulted)
                        {
                            Abort();
                        }
                        else
                        {
                            Close();
                        }
                    }
                    catch
                    {
                        // Close can fail, for example on a timeout or a dropped connection.
                        // Aborting then still frees the channel, and the exception is not
                        // rethrown.
                        Abort();
                    }
                }
                // The container is released on both the Dispose and finalizer paths. Errors from
                // it are swallowed so disposal always completes and sets the flag.
                try
                {
                    services.Dispose();
                }
                catch
                {
                }
                disposed = true;
            }
        }

        /// <summary>
        /// The container falls back to the parent provider given at construction when it has no
        /// match. With no container, null is returned.
        /// </summary>
        object System.IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            else
            {
                return null;
            }
        }

        #endregion
        
        #region Public constructors and destructor
        /// <summary>
        /// The binding and contract come from the configuration entry while the address comes from
        /// hostUri, so one configuration entry can serve any host. hostUri must be a non-null
        /// absolute URI, or GetServicePath throws before the base constructor runs.
        /// </summary>
        public LibraryServerServiceProxyClient(IServiceProvider parentProvider, Uri hostUri)
            : base(ENDPOINT_CONFIGURE_NAME, GetServicePath(hostUri))
        {
            services = new ServiceContainer(parentProvider);
        }

        /// <summary>
        /// This is a safety net for callers that never dispose. It releases only the container and
        /// leaves the channel alone.
        /// </summary>
        ~LibraryServerServiceProxyClient()
        {
            this.Dispose(false);
        }
        /// <summary>
        /// Resolves the relative service path against serverUri by standard URI rules and returns
        /// the absolute string form, which ClientBase takes as the remote address.
        /// </summary>
        private static string GetServicePath(Uri serverUri)
        {
            Uri servicePath = new Uri(serverUri, ENDPOINT_SERVICE_PATH);
            return servicePath.AbsoluteUri;
        }
        #endregion
    }
}
