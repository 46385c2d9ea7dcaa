/*
 * Runs TCP listeners that each take one message per connection and pass it to RequestAccepted
 * subscribers. Start binds and listens on the endpoint in a TcpServerParameters, records the
 * socket in listeners, and begins an asynchronous accept. AcceptCallback re-arms the accept and
 * starts a single receive; ReceiveCallback decodes the bytes as ASCII, raises the event and then
 * closes the connection. Stop closes a listener this instance registered, or otherwise connects to
 * the endpoint and sends STOPPING_CODE so the listener that receives it closes itself. Both
 * callbacks read the disposed flag and close their sockets once it is set.
 */
using ElvaRia.Upload.Components;
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Linq;
using System.Text;
using System.Net;
using System.Net.Sockets;

namespace ElvaRia.Library.Components.Host.Controllers.SocketService
{
    class SocketTcpServer : IDisposable, IServiceProvider, ITcpServer
    {
        #region Constants

        /// <summary>
        /// A connection whose first read equals this text stops the listener that received it
        /// instead of raising RequestAccepted.
        /// </summary>
        const string STOPPING_CODE = "{BE1F3AB7-EBB3-47E9-A4DC-19F85CCBEB04}";
        /// <summary>
        /// Used for the stop request's connect wait and its socket send and receive timeouts, in
        /// milliseconds (60 seconds).
        /// </summary>
        const int DEFAULT_TIMEOUT = 60000;

        #endregion Constants

        #region Fields

        private bool disposed = false;
        private ServiceContainer services;

        private int maxActiveSockets;
        private int bufferSize;

        private EventHandler<TcpServerEventArgs> requestAcceptedHandler;

        /// <summary>
        /// Keyed by the parameters passed to Start; Start and Stop lock on it.
        /// </summary>
        private Dictionary<TcpServerParameters, Socket> listeners;

        #endregion Fields

        #region IDisposable Members

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    // Every registered listener is closed and the map is emptied. Exceptions here
                    // and from disposing services are ignored so that both steps run.
                    foreach (KeyValuePair<TcpServerParameters, Socket> pair in this.listeners) {
                        Socket listener = pair.Value;
                        StopLocalServer(listener);
                    }
                    this.listeners.Clear();
                }
                catch
                {
                }
                try
                {
                    this.services.Dispose();
                }
                catch
                {
                }
                this.disposed = true;
            }
        }

        #endregion IDisposable Members

        #region IServiceProvider Members

        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }
            return null;
        }

        #endregion

        #region ITcpServer Members

        event EventHandler<TcpServerEventArgs> ITcpServer.RequestAccepted
        {
            add
            {
                this.requestAcceptedHandler += value;
            }
            remove
            {
                this.requestAcceptedHandler -= value;
            }
        }

        void ITcpServer.Start(TcpServerParameters para)
        {
            // Binding happens outside the lock, so a bind or listen failure reaches the caller and
            // nothing is registered. If para is already registered, the existing entry is kept.
            Socket listener = StartLocalServer(para);
            lock (this.listeners) {
                if (! this.listeners.ContainsKey(para)) {
                    this.listeners.Add(para, listener);
                }
            }
        }

        void ITcpServer.Stop(TcpServerParameters para)
        {
            Socket listener = null;
            lock (this.listeners)
            { 
                // The listener is removed under the lock but closed outside it.
                if (this.listeners.ContainsKey(para))
                {
                    listener = this.listeners[para];
                    this.listeners.Remove(para);
                }
            }

            if (listener == null) {
                // When no listener for para is known here, the stop code is sent over the network
                // instead, so any listener of this class on that endpoint, in this instance or
                // another, closes itself.
                RequestStopLocalServer(para);
            }
            else {
                StopLocalServer(listener);
            }
        }  

        #endregion

        #region Properties

        /// <summary>
        /// Read by StartLocalServer as the listen backlog, so a change only affects listeners
        /// started afterwards; the default is 10.
        /// </summary>
        public int MaxActiveSockets
        {
            get { return maxActiveSockets; }
            set
            {
                if (maxActiveSockets != value)
                {
                    maxActiveSockets = value;
                }
            }
        }

        /// <summary>
        /// Read in AcceptCallback for each new connection, so a change applies to the next accepted
        /// one. The default is 128 * 1024 = 131072 bytes, the most a single read can return.
        /// </summary>
        public int BufferSize
        {
            get { return bufferSize; }
            set
            {
                if (bufferSize != value)
                {
                    bufferSize = value;
                }
            }
        }

        #endregion Properties

        #region Constructor and finalizer

        public SocketTcpServer(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);

            this.maxActiveSockets = 10;
            this.bufferSize = 128 * 1024;

            this.listeners = new Dictionary<TcpServerParameters, Socket>();

            // If the parent provides no IDisplayer, a ConsoleDisplayer is registered locally so
            // the callbacks' error reporting still finds one through GetService.
            IDisplayer messageManager = parentProvider.GetService<IDisplayer>();
            if (messageManager == null) {
                this.services.AddService(typeof(IDisplayer), new ConsoleDisplayer());
            }
        }

        ~SocketTcpServer()
        {
            this.Dispose(false);
        }

        #endregion Constructor and finalizer

        #region Private methods

        private void OnRequestAccepted(TcpServerEventArgs e)
        {
            if (this.requestAcceptedHandler != null)
            {
                // Handlers run on the socket's completion thread before the connection is closed;
                // an exception thrown by a handler is reported by the catch in ReceiveCallback.
                this.requestAcceptedHandler(this, e);
            }
        }

        private void ReceiveCallback(IAsyncResult asyncResult)
        {
            bool stopSignal = false;
            ReceiveState state = (ReceiveState)asyncResult.AsyncState;
            Socket handler = state.handler;
            byte[] buffer = state.buffer;

            string content = null;
            try
            {
                // Only this one read is taken per connection, so a request longer than what it
                // returns is seen cut short.
                int numBytesRead = handler.EndReceive(asyncResult);

                content = Encoding.ASCII.GetString(buffer, 0, numBytesRead);

                // The comparison is exact: the stop code followed by any extra bytes is treated as
                // an ordinary message.
                if (content == STOPPING_CODE) {
                    stopSignal = true;
                    // Thrown only to skip the event. The empty catch below swallows it, and the
                    // finally closes the listener because stopSignal is set.
                    throw new OperationCanceledException();
                }

                TcpServerEventArgs e = new TcpServerEventArgs {
                    Content = content,
                    Handler = handler,
                };
                OnRequestAccepted(e);
            }
            catch (OperationCanceledException)
            {
            }
            catch (Exception x)
            {
                bool shouldDisplayMessage = true;

                // Errors on content that carries the marker checked by IsIssuedByFfprobe are not
                // reported. Content is still null when EndReceive itself failed, so those errors
                // are reported.
                if (IsIssuedByFfprobe(content))
                {
                    shouldDisplayMessage = false;
                }

                if (shouldDisplayMessage)
                {
                    IDisplayer messageManager = this.GetService<IDisplayer>();
                    messageManager.Message = string.Format("Error occurred while receiving message . {0}", x.Message);
                }
            }
            finally
            {
                // Avoid unnecessary thread being waited TCP_WAIT or TIME_WAIT
                ServerUtil.CloseSocket(handler);

                // The listener is closed when the stop code arrived or the server is disposed,
                // which ends its accept loop.
                if (stopSignal || this.disposed) {
                    ServerUtil.CloseSocket(state.acceptState.listener);
                }
            }
        }

        private void AcceptCallback(IAsyncResult asyncResult)
        {
            AcceptState acceptState = (AcceptState)asyncResult.AsyncState;
            TcpServerParameters para = acceptState.para;
            Socket listener = acceptState.listener;

            Socket handler = null;
            try
            {
                // Failures here, including a listener that was already closed, go to the general
                // catch and are reported.
                handler = listener.EndAccept(asyncResult);

                // After Dispose, the accepted connection is closed and no further accept is
                // started.
                if (this.disposed) {
                    throw new OperationCanceledException();
                }

                // Accept the next connection.
                listener.BeginAccept(new AsyncCallback(AcceptCallback), new AcceptState {
                    listener = listener,
                    para = para,
                });

                // Create the state object.
                int bufferSize = this.bufferSize;
                // bufferSize is copied to a local first so the buffer length and the count passed
                // to BeginReceive agree even if the property changes meanwhile.
                byte[] buffer = new byte[bufferSize];
                handler.BeginReceive(buffer, 0, bufferSize, 0, new AsyncCallback(ReceiveCallback), new ReceiveState
                {
                    acceptState = acceptState,
                    buffer = buffer,
                    handler = handler,
                });

                // If Dispose ran while the receive was being started, the handler is closed here.
                if (this.disposed)
                {
                    throw new OperationCanceledException();
                }
            }
            catch (OperationCanceledException)
            {
                ServerUtil.CloseSocket(handler);
            }
            catch (Exception x)
            {
                IDisplayer messageManager = this.GetService<IDisplayer>();
                messageManager.Message = string.Format("Error occurred while accepting request. {0}", x.Message);

                ServerUtil.CloseSocket(handler);
            }
            finally
            {
                // Once disposed, the listener is closed so it accepts nothing more, whichever path
                // the callback took.
                if (this.disposed) {
                    ServerUtil.CloseSocket(listener);
                }
            }
        }

        private Socket StartLocalServer(TcpServerParameters para)
        {
            IPAddress ipAddress = para.Address;
            int port = para.Port;

            int maxActiveSockets = this.maxActiveSockets;

            Socket listener = null;
            try
            {
                // Create a TCP/IP socket.
                IPEndPoint localEP = new IPEndPoint(ipAddress, port);
                // The socket family follows the address, so both IPv4 and IPv6 endpoints can be
                // bound.
                listener = new Socket(ipAddress.AddressFamily, SocketType.Stream, ProtocolType.Tcp);

                listener.Bind(localEP);
                // maxActiveSockets limits the queue of connections waiting to be accepted.
                listener.Listen(maxActiveSockets);

                // Start an asynchronous socket to listen for connections.
                listener.BeginAccept(new AsyncCallback(AcceptCallback), new AcceptState {
                    listener = listener,
                    para = para,
                });

                return listener;
            }
            catch
            {
                // Closes the partly set up socket and rethrows so Start reports the failure.
                ServerUtil.CloseSocket(listener);
                throw;
            }
        }

        private void SendStopRequest(TcpServerParameters para) {
            Socket client = null;
            try
            {
                IPAddress ipAddress = para.Address;
                int port = para.Port;

                IPEndPoint remoteEP = new IPEndPoint(ipAddress, port);

                client = new Socket(ipAddress.AddressFamily, SocketType.Stream, ProtocolType.Tcp)
                {
                    SendTimeout = DEFAULT_TIMEOUT,
                    ReceiveTimeout = DEFAULT_TIMEOUT,
                };

                IAsyncResult connectAsyncResult = client.BeginConnect(remoteEP, null, null);
                // Waits up to 60 seconds; if the connect hasn't completed by then, Connected is
                // false and nothing is sent. Other errors reach Stop's caller, and the finally
                // still closes the client.
                connectAsyncResult.AsyncWaitHandle.WaitOne(DEFAULT_TIMEOUT, true);

                if (client.Connected)
                {
                    // Encode the data string into a byte array.
                    byte[] msg = Encoding.ASCII.GetBytes(STOPPING_CODE);
                    // Send the data through the socket.
                    client.Send(msg);
                }
            }
            finally
            {
                ServerUtil.CloseSocket(client);
            }
        }

        private void RequestStopLocalServer(TcpServerParameters para) {
            SendStopRequest(para);
        }

        private void StopLocalServer(Socket listener)
        {
            ServerUtil.CloseSocket(listener);
        }

        private bool IsIssuedByFfprobe(string content)
        {
            // Null or empty content, as after a failed read, never counts as a match.
            if (string.IsNullOrEmpty(content))
            {
                return false;
            }

            if (content.Contains("User-Agent: Lavf/"))
            {
                return true;
            }

            return false;
        }

        #endregion Private methods

        #region Private classes

        /// <summary>
        /// Carries the listener and its parameters through BeginAccept so each callback can re-arm
        /// the same listener.
        /// </summary>
        class AcceptState
        {
            public TcpServerParameters para;
            public Socket listener;
        }

        /// <summary>
        /// Keeps acceptState so ReceiveCallback can close the listener on a stop code; buffer is
        /// the array the receive fills.
        /// </summary>
        class ReceiveState
        {
            public AcceptState acceptState;
            public Socket handler;
            public byte[] buffer;
        }

        #endregion Private classes
    }
}
