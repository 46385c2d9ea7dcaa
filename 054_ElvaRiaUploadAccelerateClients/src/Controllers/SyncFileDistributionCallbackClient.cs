/*
 * Receives file-distribution notifications over a duplex callback and remembers the data stamp and
 * time of the newest one accepted. NotifyClient drops any notification older than the last
 * accepted time, or with the same stamp, and records the rest under a ThreadSafeAccessor token.
 * The InstanceContext that wraps this object is passed in afterwards through SetCallbackInstance.
 * Dispose releases, closes and if needed aborts that context, then disposes the service container.
 */
using System;
using System.ComponentModel.Design;
using System.ServiceModel;

using ElvaRia.Upload.Accelerate.Clients.LibrarySyncFileDistributionService;
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Accelerate.Clients.Controllers {
    internal class SyncFileDistributionCallbackClient : IDisposable, IServiceProvider, IFileDistributionServiceCallback {
        bool disposed;
        private ServiceContainer services;

        int notificationAccessToken;
        Guid lastDataStamp;
        DateTime lastStampTime;

        InstanceContext callbackInstance;

        #region IDisposable Members
        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// No finalizer-specific branch exists, so Dispose(false) from the finalizer also tears
        /// down the callback context.
        /// </summary>
        protected virtual void Dispose(bool disposing) {
            if (!disposed) {
                // Set first: releasing the callback context may dispose this instance again.
                disposed = true;

                try {
                    DisposeCallbackInstance(callbackInstance);
                } catch { }

                try {
                    services.Dispose();
                } catch { }
            }
        }
        object IServiceProvider.GetService(Type serviceType) {
            if (services != null)
                return services.GetService(serviceType);

            return null;
        }
        #endregion

        void IFileDistributionServiceCallback.NotifyClient(NotificationInfo notification) {
            try
            {
                // The token is returned in the finally block, so the early returns below still
                // release access.
                ThreadSafeAccessor.AcquireAccess(ref notificationAccessToken);

                DateTime time = notification.Time;
                // The comparison is strict. If the last accepted time is 10:00, a notification
                // stamped 09:59 is dropped, while one stamped 10:00 goes on to the stamp check.
                if (this.lastStampTime > time)
                    return;

                Guid dataStamp = notification.DataStamp;
                // A repeated stamp is ignored even when its time is newer, so the time only moves
                // forward when the stamp changes.
                if (this.lastDataStamp == dataStamp)
                    return;

                lastDataStamp = dataStamp;
                lastStampTime = time;
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref notificationAccessToken);
            }
        }



        public SyncFileDistributionCallbackClient(IServiceProvider parentProvider) {
            services = new ServiceContainer(parentProvider);

            notificationAccessToken = 0;
            // With these starting values the first notification passes the time check. It is
            // accepted unless its stamp is Guid.Empty.
            lastDataStamp = Guid.Empty;
            lastStampTime = DateTime.MinValue;
        }

        ~SyncFileDistributionCallbackClient() {
            Dispose(false);
        }

        /// <summary>
        /// This must be called for Dispose to release the context. If it is never called,
        /// callbackInstance stays null and DisposeCallbackInstance returns at once.
        /// </summary>
        public void SetCallbackInstance(InstanceContext callbackInstance) {
            this.callbackInstance = callbackInstance;
        }

        /// <summary>
        /// Each step has its own try so a failing release or close does not skip the ones after it.
        /// </summary>
        void DisposeCallbackInstance(InstanceContext callbackInstance) {
            if (callbackInstance == null)
                return;

            try {
                callbackInstance.ReleaseServiceInstance();
            } catch { }

            try {
                callbackInstance.Close();
            } catch { }

            try {
                // Close can return or throw without reaching Closed. Abort then forces the context
                // down.
                if (callbackInstance.State != CommunicationState.Closed)
                    callbackInstance.Abort();
            } catch { }
        }
    }
}
