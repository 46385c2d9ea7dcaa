/*
 * Checks at intervals whether TCP endpoints accept connections. Register builds an EchoState with
 * its own Timer and stores it under a new Guid. Each tick opens and closes a socket to the
 * endpoint and reports success or the exception through the IDisplayer service. A state keeps
 * every error; once it holds more than MAX_ECHO_ERROR_COUNT errors, its timer is disposed, it is
 * marked invalid and it is removed from the dictionary. statesAccessToken guards the dictionary,
 * and each state's StateAccessToken guards that state; Unregister and Dispose take the dictionary
 * token before a state token.
 */
using System;
using System.Net;
using System.Net.Sockets;
using System.Linq;
using System.Threading;
using System.ComponentModel.Design;
using System.Collections.Generic;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.Components.Host.Controllers {
  internal class SocketEchoService : IDisposable, IServiceProvider, IEchoService {
    /// <summary>
    /// Milliseconds used for socket send, receive and connect waits, and by the callback as its
    /// wait for a state token.
    /// </summary>
    private const int DEFAULT_TIMEOUT = 60000;
    /// <summary>
    /// Errors are never cleared on success, so this counts failures over the state's whole life;
    /// the 61st failure stops echoing.
    /// </summary>
    private const int MAX_ECHO_ERROR_COUNT = 60;

    private bool disposed;
    private ServiceContainer services;

    private int statesAccessToken;
    private bool serviceAvailable;
    private Dictionary<Guid, EchoState> echoStates;
    private int endpointAccessTimeout;

    #region IEchoService
    Guid IEchoService.Register(EndPoint endpoint, TimeSpan interval) {
      if (!this.serviceAvailable) {
        throw new Exception("service is not available.");
      }

      ThreadSafeAccessor.AcquireAccess(ref this.statesAccessToken);
      try {
        if (!this.serviceAvailable) {
          throw new Exception("service is not available.");
        }

        // The timer starts inside CreateEchoState, before the state is added to the dictionary;
        // the callback works on the state object it was given, not on the dictionary.
        EchoState echoState = this.CreateEchoState(endpoint, interval);
        Guid echoGuid = echoState.Id;

        this.echoStates.Add(echoGuid, echoState);

        return echoGuid;
      }
      finally {
        ThreadSafeAccessor.ReturnAccess(ref this.statesAccessToken);
      }
    }

    void IEchoService.Unregister(Guid echoGuid) {
      if (!this.serviceAvailable) {
        throw new Exception("service is not available.");
      }

      ThreadSafeAccessor.AcquireAccess(ref this.statesAccessToken);
      try {
        if (!this.serviceAvailable) {
          throw new Exception("service is not available.");
        }

        if (!this.echoStates.ContainsKey(echoGuid)) {
          return;
        }

        EchoState echoState = this.echoStates.FirstOrDefault(s => s.Key == echoGuid).Value;
        // Takes the state token so disposing the timer does not overlap an echo that holds it.
        ThreadSafeAccessor.AcquireAccess(ref echoState.StateAccessToken);
        try {
          try {
            this.DisposeEchoState(echoState);
          }
          catch (Exception ex) {
            // Errors while disposing are reported to the displayer, and the entry is still removed
            // afterwards.
            IDisplayer displayer = this.GetService<IDisplayer>();
            displayer.Message = string.Format("Error occurred while unregistering echo. {0}", ex.ToString());
          }
        }
        finally {
          ThreadSafeAccessor.ReturnAccess(ref echoState.StateAccessToken);
        }

        this.echoStates.Remove(echoGuid);
      }
      finally {
        ThreadSafeAccessor.ReturnAccess(ref this.statesAccessToken);
      }
    }
    #endregion

    #region IDisposable Members
    public void Dispose() {
      this.Dispose(true);
      GC.SuppressFinalize(this);
    }

    protected virtual void Dispose(bool disposing) {
      if (!this.disposed) {
        ThreadSafeAccessor.AcquireAccess(ref this.statesAccessToken);
        try {
          try {
            // Cleared first so that Register, Unregister and later timer ticks stop acting before
            // the states are torn down.
            this.serviceAvailable = false;

            // Disposes a copied list of the states, and the dictionary is cleared afterwards.
            List<EchoState> echoStates = this.echoStates.Values.ToList();
            this.DisposeEchoStates(echoStates);

            this.echoStates.Clear();
          }
          catch {
          }
        }
        finally {
          ThreadSafeAccessor.ReturnAccess(ref this.statesAccessToken);
        }

        try {
          this.services.Dispose();
        }
        catch {
        }

        this.disposed = true;
      }
    }
    #endregion

    #region IServiceProvider Members
    object IServiceProvider.GetService(Type serviceType) {
      if (this.services != null) {
        return this.services.GetService(serviceType);
      }

      return null;
    }
    #endregion

    public SocketEchoService(IServiceProvider parentProvider) {
      this.services = new ServiceContainer(parentProvider);

      this.statesAccessToken = 0;
      this.serviceAvailable = true;

      this.echoStates = new Dictionary<Guid, EchoState>();
      this.endpointAccessTimeout = SocketEchoService.DEFAULT_TIMEOUT;
    }

    ~SocketEchoService() {
      this.Dispose(false);
    }

    private EchoState CreateEchoState(EndPoint endpoint, TimeSpan interval) {
      EchoState echoState = new EchoState {
        EndPoint = endpoint
      };
      // Due time and period are both the interval, so the first echo happens one interval after
      // registration.
      echoState.Timer = new Timer(this.EchoEndPointCallback, echoState, interval, interval);

      return echoState;
    }

    private void DisposeEchoState(EchoState echoState) {
      // Stopping the timer before disposing prevents further scheduled callbacks, and Valid false
      // makes ticks already running return early.
      echoState.Timer.Change(-1, -1);
      echoState.Timer.Dispose();
      echoState.Valid = false;
    }

    private void DisposeEchoStates(List<EchoState> echoStates) {
      foreach (EchoState echoState in echoStates) {
        ThreadSafeAccessor.AcquireAccess(ref echoState.StateAccessToken);
        try {
          try {
            this.DisposeEchoState(echoState);
          }
          catch {
          }
        }
        finally {
          ThreadSafeAccessor.ReturnAccess(ref echoState.StateAccessToken);
        }
      }
    }

    private void EchoEndPointCallback(object state) {
      // stop if service unavailable
      if (!this.serviceAvailable || this.disposed) {
        return;
      }

      // get echo state
      EchoState echoState = (EchoState)state;

      // check if echo state is valid
      if (!echoState.Valid) {
        // Checked before and again after taking the token, since Unregister or the error limit may
        // invalidate the state while this tick waits.
        return;
      }

      // get execlusive access of current echo state
      bool lockSuccessful = ThreadSafeAccessor.AcquireAccess(ref echoState.StateAccessToken, this.endpointAccessTimeout);
      // A tick that cannot get the state token within a minute is skipped, not retried.
      if (!lockSuccessful) {
        return;
      }

      // create displayer
      IDisplayer displayer = this.GetService<IDisplayer>();

      // do echo
      Socket socket = null;
      EndPoint endpoint;
      try {
        //// check if echo state is valid
        if (!echoState.Valid) {
          throw new Exception("Echo state is invalid.");
        }

        // retreive endpoint
        endpoint = echoState.EndPoint;

        // create socket
        socket = this.CreateSocket(endpoint);
        if (socket == null) {
          throw new WebException(string.Format("Unable connect to end point {0}.", endpoint.ToString()));
        }

        // notify echoing successful
        displayer.Message = string.Format("Echo to {0} successfully at {1}.", echoState.EndPoint.ToString(), DateTime.Now.ToString());
      }
      catch (Exception ex) {
        displayer.Message = ex.ToString();

        echoState.Errors.Add(ex);
        // With the limit at 60, the 61st failure brings Count to 61, and the state's timer is
        // disposed here.
        if (echoState.Errors.Count > SocketEchoService.MAX_ECHO_ERROR_COUNT) {
          displayer.Message = string.Format("Too many error occurred. Stop echoing {0}", echoState.EndPoint.ToString());
          this.DisposeEchoState(echoState);
        }
      }
      finally {
        // CloseSocket ignores null, so this runs whether or not a socket was created.
        this.CloseSocket(socket);
        ThreadSafeAccessor.ReturnAccess(ref echoState.StateAccessToken);
      }

      //// remove if echo state is unavailble
      if (!echoState.Valid) {
        // Runs after the state token is released, so this callback never holds a state token while
        // taking the dictionary token, which matches the order Unregister and Dispose use.
        ThreadSafeAccessor.AcquireAccess(ref this.statesAccessToken);
        try {
          try {
            Guid echGuid = echoState.Id;
            // Unregister may already have removed the entry, in which case nothing happens.
            if (this.echoStates.ContainsKey(echGuid)) {
              this.echoStates.Remove(echGuid);
            }
          }
          catch {
          }
        }
        finally {
          ThreadSafeAccessor.ReturnAccess(ref this.statesAccessToken);
        }
      }
    }

    private Socket CreateSocket(EndPoint endpoint) {
      bool connected = false;
      Socket socket = null;
      try {
        // create socket
        socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
        socket.SendTimeout = DEFAULT_TIMEOUT;
        socket.ReceiveTimeout = DEFAULT_TIMEOUT;

        // connect target
        IAsyncResult ar = socket.BeginConnect(endpoint, null, null);
        // Waits up to a minute for the asynchronous connect, and the result is read from
        // socket.Connected rather than from EndConnect.
        ar.AsyncWaitHandle.WaitOne(DEFAULT_TIMEOUT, true);
        connected = socket.Connected;
        if (connected) {
          return socket;
        }

        // connection failed
        return null;
      }
      finally {
        // Any path that does not return a connected socket, including an exception, closes the
        // socket here.
        if (!connected) {
          this.CloseSocket(socket);
        }
      }
    }

    private void CloseSocket(Socket socket) {
      // Shutdown and Close each swallow their own exceptions, so Close still runs when Shutdown
      // fails.
      try {
        if (socket != null) {
          socket.Shutdown(SocketShutdown.Both);
        }
      }
      catch {
      }

      try {
        if (socket != null) {
          socket.Close();
        }
      }
      catch {
      }
    }

    private class EchoState {
      /// <summary>
      /// A public field, not a property, so it can be passed by ref to ThreadSafeAccessor.
      /// </summary>
      public int StateAccessToken;

      private Guid id;

      public bool Valid {
        get;
        set;
      }

      public Guid Id {
        get { return this.id; }
      }

      public Timer Timer {
        get;
        set;
      }

      public List<Exception> Errors {
        get;
        set;
      }

      public EndPoint EndPoint {
        get;
        set;
      }

      /// <summary>
      /// A new state starts valid, with an empty error list and a new Guid that becomes its
      /// dictionary key.
      /// </summary>
      public EchoState() {
        this.StateAccessToken = 0;
        this.Valid = true;
        this.Errors = new List<Exception>();
        this.id = Guid.NewGuid();
      }
    }
  }
}
