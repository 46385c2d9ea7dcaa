/*
 * Keeps a table of duplex service clients and sends a notification to each of them whenever the
 * data change monitor raises DataChanged. Clients are added and removed through the
 * INotificationManager methods, which run inside a service call so that the caller's callback
 * channel can be captured. The event handler copies the table under dataAccessLock and then queues
 * one thread pool work item per client, so no notification is sent while that lock is held. A
 * failing client is dropped at once when its channel is already disposed, or after repeated
 * errors.
 */
using System;
using System.Collections.Generic;
using System.Linq;

namespace ElvaRia.Upload.Accelerate.Services.Controllers
{
  using System.ComponentModel.Design;
  using System.ServiceModel;
  using System.Threading;

  using ElvaRia.Upload.Accelerate.DataContracts;
  using ElvaRia.Upload.Accelerate.Services.Models;
  using ElvaRia.Upload.Components;
  using ElvaRia.Data.Local;

  internal class LibraryDataNotificationManager : IDisposable, IServiceProvider, INotificationManager
  {
    #region Private Fields

    private bool disposed;

    /// <summary>
    /// Child container whose parent is the provider given to the constructor; services not added
    /// here, such as the data change monitor and the log writer, are resolved through that parent.
    /// </summary>
    private ServiceContainer services;

    /// <summary>
    /// Token passed to ThreadSafeAccessor to guard registerdClients; the interface methods and the
    /// event handler take it, and the private RegisterNewClient and UnregisterClient expect the
    /// caller to hold it.
    /// </summary>
    private int dataAccessLock;
    /// <summary>
    /// Separate token for dataChangeMonitor_DataChanged, taken with the configured timeout; an
    /// event that cannot get it in time is dropped.
    /// </summary>
    private int eventHandlingLock;
    private Dictionary<Guid, LibraryNotificationClient> registerdClients;

    #endregion

    #region Public Properties

    /// <summary>
    /// Milliseconds the event handler waits for eventHandlingLock before giving up on an event; the
    /// constructor sets it to 10000.
    /// </summary>
    public int IDataChangeMonitorEventHandlingTimeoutInMillisecond { get; set; }
    /// <summary>
    /// Number of recorded failures a client may exceed before removal; with the default 3, the
    /// fourth failed notification unregisters the client.
    /// </summary>
    public int MaxNumberOfClientErrorTry { get; set; }

    #endregion

    #region Construction/Destruction

    public LibraryDataNotificationManager(IServiceProvider parentProvider)
    {
      services = new ServiceContainer(parentProvider);
      dataAccessLock = 0;
      eventHandlingLock = 0;

      this.registerdClients = new Dictionary<Guid, LibraryNotificationClient>();

      // Subscribing here means events arrive as soon as the manager is built, before any client
      // registers; with no clients the handler returns early.
      var dataMonitor = services.GetService<IDataChangeMonitor>();
      dataMonitor.DataChanged += new EventHandler<DataChangedEventArgs>(dataChangeMonitor_DataChanged);

      this.MaxNumberOfClientErrorTry = 3;
      this.IDataChangeMonitorEventHandlingTimeoutInMillisecond = 10000;//// 10 seconds
    }

    ~LibraryDataNotificationManager()
    {
      Dispose(false);
    }

    #endregion

    #region Helper Mthods

    private Guid RegisterNewClient()
    {
      var clientId = Guid.NewGuid();
      var registrationTime = DateTime.UtcNow;

      // OperationContext.Current exists only while a service operation is executing, so this must
      // be called from within one on a duplex channel.
      var callbackReference = OperationContext.Current.GetCallbackChannel<INotificationServiceCallback>();

      var currentClient = new LibraryNotificationClient
      {
        ID = clientId,
        RegistrationTime = registrationTime,
        CallbackReference = callbackReference
      };

      this.registerdClients.Add(clientId, currentClient);

      return clientId;
    }

    private void UnregisterClient(Guid id)
    {
      // Guid.Empty stands for a caller with no earlier registration and is skipped; unknown ids
      // are ignored as well.
      if (id == Guid.Empty) { return; }

      if (this.registerdClients.ContainsKey(id))
      {
        this.registerdClients.Remove(id);
      }
    }

    private class NotifyClientCallbackState
    {
      public Guid DataStamp { get; set; }
      public LibraryNotificationClient Client { get; set; }
      public DateTime StampTime { get; set; }
    }

    private void NotifyClientCallback(object state)
    {
      bool unregisterClient = false;
      // Runs on a thread pool thread, once per client per event; state is the object built in
      // dataChangeMonitor_DataChanged.
      var callbackState = (NotifyClientCallbackState)state;
      var client = callbackState.Client;
      var dataStamp = callbackState.DataStamp;
      var stampTime = callbackState.StampTime;
      var clientId = client.ID;

      try
      {
        var notificationInfo = new NotificationInfo
        {
          ClientID = clientId,
          DataStamp = dataStamp,
          Time = stampTime,
        };

        callbackState.Client.CallbackReference.NotifyClient(notificationInfo);
      }
      catch (ObjectDisposedException)
      {
        //// the callback channel is already closed for some reason
        //// so unregister the client immediately
        unregisterClient = true;
      }
      catch (Exception ex)
      {
        // Failures accumulate on the client; with MaxNumberOfClientErrorTry at 3, three failures
        // give Count 3, which is not above 3, and the fourth gives 4, which triggers removal.
        client.Errors.Add(ex);

        if (client.Errors.Count > this.MaxNumberOfClientErrorTry)
        {
          unregisterClient = true;
        }
      }

      try
      {
        // Removal goes through the interface method rather than the private helper so that
        // dataAccessLock is taken, since this runs on a pool thread without it.
        if (unregisterClient)
        {
          ((INotificationManager)this).UnregisterClient(clientId);
        }
      }
      catch (Exception ex)
      {
        var logWriter = services.GetService<ILogWriter>();
        logWriter.WriteError(ex, "Error occurred while removing client with error state..", "{B9D9BB7F-5616-4D73-A6A6-F286BCA5661B}");
      }
    }

    #endregion

    #region Events Handling

    private void dataChangeMonitor_DataChanged(object sender, DataChangedEventArgs e)
    {
      // Getting access is checked before the try block, so a timed-out event returns without
      // handing back a token it never received.
      var hasAccess = ElvaRia.Upload.Components.ThreadSafeAccessor.AcquireAccess(ref eventHandlingLock, this.IDataChangeMonitorEventHandlingTimeoutInMillisecond);
      if (!hasAccess)
      {
        return;
      }

      try
      {
        try
        {
          List<LibraryNotificationClient> clientsToNotify = null;
          try
          {
            // The client table is copied to a list under dataAccessLock, and the lock is released
            // right away, so registrations can proceed while notifications are queued and sent.
            ThreadSafeAccessor.AcquireAccess(ref dataAccessLock);
            clientsToNotify = this.registerdClients.Values.ToList();
          }
          finally
          {
            ThreadSafeAccessor.ReturnAccess(ref dataAccessLock);
          }

          if (clientsToNotify == null || clientsToNotify.Count <= 0)
          {
            return;
          }

          var dataStamp = e.DataStamp;
          var stampTime = e.StampTime;

          foreach (var client in clientsToNotify)
          {
            // Each client is notified on its own work item, so a slow or hung callback delays only
            // that client; the stamp values are copied into the state object.
            ThreadPool.QueueUserWorkItem(
              new WaitCallback(NotifyClientCallback),
              new NotifyClientCallbackState
              {
                Client = client,
                DataStamp = dataStamp,
                StampTime = stampTime
              });
          }
        }
        catch (Exception ex)
        {
          var logWriter = services.GetService<ILogWriter>();
          logWriter.WriteError(ex, "Error occurred while handling data change monitor event.", "{42BCEB1E-3D6D-4E44-9F1B-C16CAEE3C965}");
        }
      }
      finally
      {
        ThreadSafeAccessor.ReturnAccess(ref eventHandlingLock);
      }
    }

    #endregion

    #region INotificationManager Members

    /// <summary>
    /// A caller passing its previous id has that entry removed, and a new id is always created, so
    /// the client is held once and gets each event once; the returned id replaces the old one.
    /// </summary>
    Guid INotificationManager.RegisterClient(Guid id)
    {
      try
      {
        ThreadSafeAccessor.AcquireAccess(ref dataAccessLock);

        //// private method, no need to check id...

        //// 1. Unregister the client so that we can assure the client to receive just one event.
        UnregisterClient(id);

        //// 2. New Client
        var newId = RegisterNewClient();

        return newId;
      }
      finally
      {
        ThreadSafeAccessor.ReturnAccess(ref dataAccessLock);
      }
    }

    void INotificationManager.UnregisterClient(Guid id)
    {
      try
      {
        ThreadSafeAccessor.AcquireAccess(ref dataAccessLock);

        //// private method, no need to check id...
        UnregisterClient(id);
      }
      finally
      {
        ThreadSafeAccessor.ReturnAccess(ref dataAccessLock);
      }
    }

    #endregion

    #region IServiceProvider Members

    object IServiceProvider.GetService(Type serviceType)
    {
      if (services != null)
      {
        return services.GetService(serviceType);
      }
      return null;
    }

    #endregion

    #region IDisposable Members

    public void Dispose()
    {
      this.Dispose(true);
      GC.SuppressFinalize(this);
    }

    /// <summary>
    /// The disposed flag makes repeated calls no-ops; only the service container is disposed, and
    /// any error from it is swallowed.
    /// </summary>
    protected virtual void Dispose(bool disposing)
    {
      if (!disposed)
      {
        try { services.Dispose(); }
        catch {/* Nothing to do... */}

        disposed = true;
      }
    }

    #endregion
  }
}
