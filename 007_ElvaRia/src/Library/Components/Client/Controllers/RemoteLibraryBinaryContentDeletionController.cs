/*
 * Adapts the library server's deletion operations to the ILibraryContentDeleter contract, so a
 * remote deletion can be started, watched and ended through the same calls a local deleter offers.
 * Each contract member hands off to a private method. That method resolves ILibraryServerService
 * from the service container on every call and forwards to it, with no caching or retry. Only the
 * asynchronous path exists: BeginDeletion joins the record IDs of the given state into one
 * comma-separated string before sending them, and the synchronous Delete always throws.
 */
using ElvaRia.Upload.Components;
using System;
using System.ComponentModel.Design;
using System.Text;

namespace ElvaRia.Library.Components.Client.Controllers
{
    /// <summary>
    /// Library content deleter which feeds with remote database records.
    /// </summary>
    internal class RemoteLibraryBinaryContentDeletionController : IDisposable, IServiceProvider,
        ILibraryContentDeleter
    {
        #region IDisposable and IServiceProvider members
        private bool disposed;
        private ServiceContainer services;
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only the service container is released, and any error from it is swallowed. The
        /// disposing flag is not consulted because nothing else is held.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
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
        /// The container falls back to the parent provider when it has no match; with no container
        /// the result is null.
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

        #region ILibraryContentDeleter Members

        bool ILibraryContentDeleter.IsBinaryDeletionEnabled()
        {
            return IsBinaryDeletionEnabledFromRemote();
        }
        bool ILibraryContentDeleter.IsBinaryReadyToDelete(int recordId)
        {
            return IsRecordBinaryReadyToDeleteFromRemote(recordId);
        }

        bool ILibraryContentDeleter.IsBinaryDeleted(int recordId)
        {
            return IsRecordBinaryDeletedFromRemote(recordId);
        }

        LibraryContentDeletionState ILibraryContentDeleter.GetState()
        {
            LibraryContentDeletionState state =
                GetLibraryContentDeletionStateFromRemote();
            return state;
        }

        int[] ILibraryContentDeleter.GetProcessedRecordIds(int count)
        {
            return GetProcessedRecordIdsFromRemote(count);
        }

        LibraryContentDeletionRecordResult ILibraryContentDeleter.GetDeletionResult(int recordId)
        {
            return GetBinaryDeletionRecordResultFromRemote(recordId);
        }

        /// <summary>
        /// This always throws. The remote client offers only the BeginDeletion and EndDeletion
        /// pair, with progress read through GetState and GetProcessedRecordIds.
        /// </summary>
        void ILibraryContentDeleter.Delete(object state)
        {
            throw new NotSupportedException("Synchronous operation is not supported in remote client.");
        }

        void ILibraryContentDeleter.BeginDeletion(object state)
        {
            // A null state also fails this type test, so the private method below can cast with as
            // and skip a null check.
            if (!(state is LibraryContentDeletionState))
            {
                throw new ArgumentException("state must be of type LibraryContentDeletionState");
            }
            BeginLibraryContentDeletionFromRemote(state);
        }

        void ILibraryContentDeleter.EndDeletion()
        {
            EndLibraryContentDeletionFromRemote();
        }

        void ILibraryContentDeleter.ResetFailedStatus()
        {
            ResetBinaryDeletionChaptersFailedStatusFromRemote();
        }

        #endregion

        #region Public constructors and destructor
        
        /// <summary>
        /// The separator is fixed to a comma here, and BuildRecordIdsQueryValue uses it to join
        /// record IDs.
        /// </summary>
        public RemoteLibraryBinaryContentDeletionController(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
            recordIdSepChar = ',';
        }

        ~RemoteLibraryBinaryContentDeletionController()
        {
            this.Dispose(false);
        }

        #endregion

        #region Private methods
        /// <summary>
        /// Each private helper resolves the accessor afresh, so the call uses whichever
        /// ILibraryServerService the container or its parent supplies at that moment.
        /// </summary>
        private bool IsBinaryDeletionEnabledFromRemote()
        {
            var accessor = services.GetService<ILibraryServerService>();
            return accessor.IsBinaryDeletionEnabled();
        }

        private bool IsRecordBinaryReadyToDeleteFromRemote(int recordId)
        {
            var accessor = services.GetService<ILibraryServerService>();
            return accessor.IsRecordBinaryReadyToDelete(recordId);
        }

        private bool IsRecordBinaryDeletedFromRemote(int recordId)
        {
            var accessor = services.GetService<ILibraryServerService>();
            return accessor.IsRecordBinaryDeleted(recordId);
        }

        private LibraryContentDeletionState GetLibraryContentDeletionStateFromRemote()
        {
            var accessor = services.GetService<ILibraryServerService>();
            return accessor.GetBinaryDeletionStatus();
        }

        private int[] GetProcessedRecordIdsFromRemote(int count)
        {
            var accessor = services.GetService<ILibraryServerService>();
            return accessor.GetBinaryDeletionProcessedRecordIds(count);
        }

        private void BeginLibraryContentDeletionFromRemote(object state)
        {
            LibraryContentDeletionState completionState = state as LibraryContentDeletionState;
            var accessor = services.GetService<ILibraryServerService>();
            // A null or empty RecordIds array is sent as null rather than joined.
            // BuildRecordIdsQueryValue throws on empty input, so this check keeps such a state
            // from failing.
            string ids = null;
            if (completionState.RecordIds != null &&
                completionState.RecordIds.Length > 0)
            {
                ids = this.BuildRecordIdsQueryValue(completionState.RecordIds);
            }
            accessor.BeginBinaryDeletion(ids);
        }

        private void EndLibraryContentDeletionFromRemote()
        {
            var accessor = services.GetService<ILibraryServerService>();
            accessor.EndBinaryDeletion();
        }

        private LibraryContentDeletionRecordResult GetBinaryDeletionRecordResultFromRemote(int id)
        {
            var accessor = services.GetService<ILibraryServerService>();
            return accessor.GetBinaryDeletionRecordResult(id);
        }

        private void ResetBinaryDeletionChaptersFailedStatusFromRemote()
        {
            var accessor = services.GetService<ILibraryServerService>();
            accessor.ResetBinaryDeletionChaptersFailedStatus();
        }

        /// <summary>
        /// Joins IDs in array order. For example, {12, 7, 30} builds "12,7,30,", and trimming the
        /// trailing separator leaves "12,7,30". Negative IDs keep their minus sign, and duplicates
        /// are kept.
        /// </summary>
        private string BuildRecordIdsQueryValue(int[] recordIds)
        {
            if (recordIds == null || recordIds.Length <= 0)
            {
                throw new ArgumentException("Record ID list cannot be null or empty.");
            }
            StringBuilder strBuilder = new StringBuilder();
            foreach (int id in recordIds)
            {
                strBuilder.Append(id.ToString());
                strBuilder.Append(recordIdSepChar);
            }
            string ids =
                strBuilder.ToString().TrimEnd(recordIdSepChar);
            return ids;
        }
        #endregion

        #region Private member variables
        /// <summary>
        /// Separator for the joined ID string; it is set once in the constructor and never changed
        /// afterwards.
        /// </summary>
        private char recordIdSepChar;
        #endregion
    }
}
