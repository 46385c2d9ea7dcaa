using System;
using System.ServiceModel;
using System.Threading;

using ElvaRia.Data.Local;
using ElvaRia.Upload.Accelerate.Clients.LibrarySyncDataNotificationService;
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Accelerate.Clients.Controllers
{
    public static class DataChangeMonitorFactory
    {
        /// <summary>
        /// Creates a monitor of the library data of the COSA host, told of changes by the host's
        /// data notification service; a lost registration is renewed every
        /// reconnectionIntervalMillisecond.
        /// </summary>
        public static IDataChangeMonitor CreateRemoteSyncLibraryDataChangeMonitor(IServiceProvider parentProvider, Uri hostUri, int reconnectionIntervalMillisecond)
        {
            return new RemoteSyncLibraryDataChangeMonitor(parentProvider, hostUri)
            {
                ReconnectionIntervalMillisecond = reconnectionIntervalMillisecond
            };
        }
    }

    /// <summary>
    /// Registered with the host's data notification service while monitoring; raises DataChanged
    /// for each notice that is not older than the last one and carries a new data stamp.
    /// </summary>
    internal class RemoteSyncLibraryDataChangeMonitor : RemoteHostClient, IDataChangeMonitor, INotificationServiceCallback
    {
        /// <summary>
        /// Receives the host's notices for the monitor; a context closing with its session does not
        /// dispose the monitor.
        /// </summary>
        [CallbackBehavior(ConcurrencyMode = ConcurrencyMode.Multiple, UseSynchronizationContext = false)]
        private class NotificationCallback : INotificationServiceCallback
        {
            private readonly INotificationServiceCallback monitor;
            public NotificationCallback(INotificationServiceCallback monitor) { this.monitor = monitor; }
            void INotificationServiceCallback.NotifyClient(NotificationInfo notification) { monitor.NotifyClient(notification); }
        }

        private readonly object accessLock = new object();
        private bool monitoring;
        private LibrarySyncDataNotificationServiceClientProxy proxy;
        private Guid clientId;
        private Timer reconnectionTimer;

        private int notificationAccessToken;
        private Guid lastDataStamp;
        private DateTime lastStampTime;

        public event EventHandler<DataChangedEventArgs> DataChanged;

        public int ReconnectionIntervalMillisecond { get; set; }

        public RemoteSyncLibraryDataChangeMonitor(IServiceProvider parentProvider, Uri hostUri)
            : base(parentProvider, hostUri)
        {
            this.clientId = Guid.Empty;
            this.lastDataStamp = Guid.Empty;
            this.lastStampTime = DateTime.MinValue;
            this.reconnectionTimer = new Timer(state => Reconnect(), null, Timeout.Infinite, Timeout.Infinite);
        }

        #region IDataChangeMonitor Members

        /// <summary>
        /// A host that cannot be reached now is tried again after the reconnection interval.
        /// </summary>
        public void StartMonitoring()
        {
            lock (accessLock)
            {
                if (monitoring)
                    return;
                monitoring = true;
            }
            Reconnect();
        }

        public void StopMonitoring()
        {
            lock (accessLock)
            {
                monitoring = false;
                reconnectionTimer.Change(Timeout.Infinite, Timeout.Infinite);
                CloseProxy(true);
            }
        }

        #endregion

        private void Reconnect()
        {
            lock (accessLock)
            {
                if (!monitoring)
                    return;
                try
                {
                    CloseProxy(false);
                    proxy = new LibrarySyncDataNotificationServiceClientProxy(this, new InstanceContext(new NotificationCallback(this)), hostUri);
                    proxy.InnerChannel.Faulted += channel_Lost;
                    proxy.InnerChannel.Closed += channel_Lost;
                    clientId = proxy.RegisterClient(clientId);
                    if (clientId == Guid.Empty)
                        throw new CommunicationException("The COSA host refused to register this client for data change notices.");
                }
                catch (Exception ex)
                {
                    var logger = this.GetService<ILogWriter>();
                    if (logger != null)
                        logger.WriteError(ex, "Unable to register with the COSA host's data notification service.", "{3C9A6E21-7B84-4D0F-A5E2-96F1C8B7D403}");
                    reconnectionTimer.Change(ReconnectionIntervalMillisecond, Timeout.Infinite);
                }
            }
        }

        private void channel_Lost(object sender, EventArgs e)
        {
            lock (accessLock)
            {
                if (monitoring && proxy != null && sender == proxy.InnerChannel)
                    reconnectionTimer.Change(ReconnectionIntervalMillisecond, Timeout.Infinite);
            }
        }

        /// <summary>
        /// Closes the notification session. The registration is ended over a connection of its own, so
        /// it ends whatever state the session is in.
        /// </summary>
        private void CloseProxy(bool unregister)
        {
            if (proxy == null)
                return;
            var closing = proxy;
            proxy = null;
            closing.Dispose();

            if (unregister && clientId != Guid.Empty)
            {
                try
                {
                    using (var unregistering = new LibrarySyncDataNotificationServiceClientProxy(this, new InstanceContext(new NotificationCallback(this)), hostUri))
                        unregistering.UnregisterClient(clientId);
                }
                catch { }
                clientId = Guid.Empty;
            }
        }

        /// <summary>
        /// Accepts a notice only if it is not older than the last one and carries a new stamp, the
        /// rule of SyncFileDistributionCallbackClient.
        /// </summary>
        void INotificationServiceCallback.NotifyClient(NotificationInfo notification)
        {
            try
            {
                ThreadSafeAccessor.AcquireAccess(ref notificationAccessToken);

                if (this.lastStampTime > notification.Time)
                    return;
                if (this.lastDataStamp == notification.DataStamp)
                    return;

                lastDataStamp = notification.DataStamp;
                lastStampTime = notification.Time;
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref notificationAccessToken);
            }

            var handler = DataChanged;
            if (handler != null)
                handler(this, new DataChangedEventArgs { DataStamp = notification.DataStamp, StampTime = notification.Time });
        }

        protected override void DisposeClient(bool disposing)
        {
            if (disposing)
            {
                try { StopMonitoring(); }
                catch { }
                try { reconnectionTimer.Dispose(); }
                catch { }
            }
        }
    }
}
