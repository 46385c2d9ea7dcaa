/*
 * Checks whether a server can be reached. It takes an IP address, or a host name that it resolves
 * through DNS to its first IPv4 address, then pings that address and tries a TCP connection on
 * port 9053. BeginQuery runs a query on the thread pool and reports through the started, aborted
 * and completed events, while Query runs it synchronously and raises no events. Each asynchronous
 * query gets an id from lastQueryId. Starting a newer query marks every older one stale: its
 * events are suppressed and its worker stops at the next staleness check. A running counter tracks
 * workers still in progress for IsRunning.
 */
using System;
using System.ComponentModel.Design;
using System.Linq;
using System.Net;
using System.Net.NetworkInformation;
using System.Net.Sockets;
using System.Threading;
using ElvaRia.Upload.Forms.ServerConnection.Models;


namespace ElvaRia.Upload.Forms.ServerConnection.Controllers
{
    internal class ServerStatusQuerier : IDisposable, IServiceProvider, IServerStatusQuerier, IOperationController
    {
        private bool disposed;
        private ServiceContainer services;
        /// <summary>
        /// Id of the most recently started asynchronous query; any query whose id is lower than
        /// this is stale.
        /// </summary>
        private long lastQueryId;
        /// <summary>
        /// Milliseconds each asynchronous query sleeps before resolving and probing, so a quick
        /// newer query can supersede it first.
        /// </summary>
        private int queryDelay;
        /// <summary>
        /// Milliseconds used both as the connect wait and as the socket send and receive timeouts.
        /// </summary>
        private int socketTimeout;
        /// <summary>
        /// Number of worker items between their start and their exit, changed only through
        /// Interlocked.
        /// </summary>
        private int runningCount;

        event EventHandler<ServerStatusQueryEventArgs> IServerStatusQuerier.ProcessStarted
        {
            add
            {
                processStartedHandler += value;
            }
            remove
            {
                processStartedHandler -= value;
            }
        }
        private EventHandler<ServerStatusQueryEventArgs> processStartedHandler;
        event EventHandler<ServerStatusQueryEventArgs> IServerStatusQuerier.ProcessAborted
        {
            add
            {
                processAbortedHandler += value;
            }
            remove
            {
                processAbortedHandler -= value;
            }
        }
        private EventHandler<ServerStatusQueryEventArgs> processAbortedHandler;
        event EventHandler<ServerStatusQueryEventArgs> IServerStatusQuerier.ProcessCompleted
        {
            add
            {
                processCompletedHandler += value;
            }
            remove
            {
                processCompletedHandler -= value;
            }
        }
        private EventHandler<ServerStatusQueryEventArgs> processCompletedHandler;

        public ServerStatusQuerier(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            this.lastQueryId = 0;
            this.queryDelay = 1500;
            this.socketTimeout = 2000;
            this.runningCount = 0;
        }
        ~ServerStatusQuerier()
        {
            Dispose(false);
        }
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// The disposed flag makes repeated calls no-ops. The finalizer path also disposes the
        /// service container, and any exception from it is swallowed.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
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

        /// <summary>
        /// This and the two following raisers drop the event when a newer query has started, so
        /// subscribers only hear about the latest query.
        /// </summary>
        private void OnProcessStarted(long queryId, ServerStatusQueryEventArgs e)
        {
            if (queryId < this.lastQueryId)
            {
                return;
            }
            if (this.processStartedHandler != null)
            {
                this.processStartedHandler(this, e);
            }
        }
        private void OnProcessAborted(long queryId, ServerStatusQueryEventArgs e)
        {
            if (queryId < this.lastQueryId)
            {
                return;
            }
            if (this.processAbortedHandler != null)
            {
                this.processAbortedHandler(this, e);
            }
        }
        private void OnProcessCompleted(long queryId, ServerStatusQueryEventArgs e)
        {
            if (queryId < this.lastQueryId)
            {
                return;
            }
            if (this.processCompletedHandler != null)
            {
                this.processCompletedHandler(this, e);
            }
        }

        private void IncreaseRunningCount()
        {
            Interlocked.Increment(ref this.runningCount);
        }
        private void DecreaseRunningCount()
        {
            Interlocked.Decrement(ref this.runningCount);
        }
        /// <summary>
        /// Plain read of the counter, used only by IsRunning.
        /// </summary>
        private bool IsRunningCountZero()
        {
            return (this.runningCount == 0);
        }
        /// <summary>
        /// Called between steps so a superseded query stops early. For example, query 3 reaching a
        /// check after BeginQuery has set lastQueryId to 4 throws here.
        /// </summary>
        private void TryToThrowOperationCanceledException(long queryId)
        {
            if (queryId < this.lastQueryId)
            {
                throw new OperationCanceledException("Query is out of date.");
            }
        }
        /// <summary>
        /// Throws OperationCanceledException rather than an argument exception, so the worker ends
        /// silently without raising ProcessAborted. At least one of name or address must be
        /// present, and whichever is present must pass its DataUtil format check.
        /// </summary>
        private void ThrowOperationCanceledExceptionIfParameterInvalid(ServerStatusQueryParameter para)
        {
            if (para == null)
            {
                throw new OperationCanceledException("Parameter is missing.");
            }
            if (string.IsNullOrEmpty(para.ServerName) && string.IsNullOrEmpty(para.ServerAddress))
            {
                throw new OperationCanceledException("No server name or address was provided.");
            }
            if (!string.IsNullOrEmpty(para.ServerAddress) && !DataUtil.IsServerAddressValid(para.ServerAddress))
            {
                throw new OperationCanceledException("Server address format was invalid.");
            }
            if (!string.IsNullOrEmpty(para.ServerName) && !DataUtil.IsServerNameValid(para.ServerName))
            {
                throw new OperationCanceledException("Server name format was invalid.");
            }
        }

        /// <summary>
        /// Returns true only for IPStatus.Success; any other status gives false, while exceptions
        /// from Send reach the caller.
        /// </summary>
        private bool PingToServer(IPAddress address)
        {
            using (Ping pingSender = new Ping())
            {
                if (pingSender.Send(address).Status == IPStatus.Success)
                {
                    return true;
                }
            }
            return false;
        }
        /// <summary>
        /// Shutdown and Close each have their own try, so a Shutdown failure, such as on a socket
        /// that never connected, still lets Close run.
        /// </summary>
        private void CloseSocket(Socket socket)
        {
            try
            {
                if (socket != null)
                {
                    socket.Shutdown(SocketShutdown.Both);
                }
            }
            catch
            {
            }
            try
            {
                if (socket != null)
                {
                    socket.Close();
                }
            }
            catch
            {
            }
        }
        /// <summary>
        /// Waits up to socketTimeout for the connect. If the server does not answer within 2000 ms,
        /// the wait ends and Connected is still false. The socket is closed in every case, because
        /// only reachability is reported.
        /// </summary>
        private bool ConnectToServer(IPAddress address)
        {
            Socket socket = null;
            try
            {
                IPEndPoint ipEndpoint = new IPEndPoint(address, 9053);
                socket = new Socket(AddressFamily.InterNetwork, SocketType.Stream, ProtocolType.Tcp);
                socket.SendTimeout = this.socketTimeout;
                socket.ReceiveTimeout = this.socketTimeout;
                socket.BeginConnect(ipEndpoint, null, null).AsyncWaitHandle.WaitOne(this.socketTimeout, true);
                return socket.Connected;
            }
            finally
            {
                CloseSocket(socket);
            }
        }
        /// <summary>
        /// A non-empty address takes precedence over the name. Successful means only that an
        /// address was obtained. Ping and connect failures are swallowed and leave their flags
        /// false. The staleness checks throw out of this method for stale asynchronous queries.
        /// </summary>
        private ServerStatusQueryResult GetServerStatus(long queryId, ServerStatusQueryParameter para)
        {
            ServerStatusQueryResult result = new ServerStatusQueryResult();
            string serverAddress = para.ServerAddress;
            string serverName = para.ServerName;
            IPAddress iPAddress = null;
            if (!string.IsNullOrEmpty(serverAddress))
            {
                iPAddress = DataUtil.GetIPAddress(serverAddress);
                if (iPAddress != null)
                {
                    result.ServerAddress = iPAddress.ToString();
                }
                else
                {
                    result.ErrorMessage = "Server address format is invalid.";
                    return result;
                }
            }
            else if (!string.IsNullOrEmpty(serverName))
            {
                IPHostEntry iPHostEntry = null;
                try
                {
                    iPHostEntry = Dns.GetHostEntry(serverName);
                    result.ServerName = serverName;
                }
                catch (Exception ex)
                {
                    result.ErrorMessage = "Server name could not be resolved.";
                    result.Error = ex;
                    return result;
                }
                // DNS may return IPv6 entries first; only the first IPv4 address is used, matching
                // the InterNetwork socket in ConnectToServer.
                iPAddress = iPHostEntry.AddressList.FirstOrDefault((IPAddress a) => (a.AddressFamily == AddressFamily.InterNetwork));
                if (iPAddress == null)
                {
                    result.ErrorMessage = "Could not get IP address from server name.";
                    return result;
                }
                result.ServerAddress = iPAddress.ToString();
            }
            else
            {
                result.ErrorMessage = "No server address or name provided.";
                return result;
            }

            TryToThrowOperationCanceledException(queryId);
            result.Successful = true;
            try
            {
                result.PingSuccessful = PingToServer(iPAddress);
            }
            catch
            {
            }

            TryToThrowOperationCanceledException(queryId);
            try
            {
                result.ConnectSuccessful = ConnectToServer(iPAddress);
            }
            catch
            {
            }
            TryToThrowOperationCanceledException(queryId);
            return result;
        }
        /// <summary>
        /// Thread-pool body for BeginQuery. Order of steps: count up, check staleness, raise
        /// started, validate, sleep, check again, probe, check again, then report. Each exit path
        /// decrements the counter exactly once.
        /// </summary>
        private void QueryServerStatus(object state)
        {
            IncreaseRunningCount();
            ServerStatusQueryEventArgs eventArgs = state as ServerStatusQueryEventArgs;
            long queryId = eventArgs.QueryId;
            try
            {
                TryToThrowOperationCanceledException(queryId);
                OnProcessStarted(queryId, eventArgs);
                
                ThrowOperationCanceledExceptionIfParameterInvalid(eventArgs.Parameter);

                Thread.Sleep(this.queryDelay);
                TryToThrowOperationCanceledException(queryId);

                eventArgs.Result = GetServerStatus(queryId, eventArgs.Parameter);

                TryToThrowOperationCanceledException(queryId);
                // The counter drops before the final event, so a handler on the only running query
                // already sees IsRunning as false. Handler exceptions are swallowed by the inner
                // catch, so they cannot reach the outer catches and decrement again.
                DecreaseRunningCount();
                try
                {
                    if (eventArgs.Result.Successful)
                    {
                        OnProcessCompleted(queryId, eventArgs);
                    }
                    else
                    {
                        OnProcessAborted(queryId, eventArgs);
                    }
                }
                catch
                {
                }
            }
            catch (OperationCanceledException)
            {
                DecreaseRunningCount();
            }
            catch (Exception ex)
            {
                DecreaseRunningCount();
                if (eventArgs.Result == null)
                {
                    eventArgs.Result = new ServerStatusQueryResult();
                }
                eventArgs.Result.Error = ex;
                OnProcessAborted(queryId, eventArgs);
            }
        }

        #region IServerStatusQuerier Implementation
        /// <summary>
        /// Returns at once. The atomic increment gives each query a unique id and makes every
        /// earlier query stale. For example, if two calls come in quickly and get ids 1 and 2,
        /// query 1 sees lastQueryId 2 after its sleep and exits silently.
        /// </summary>
        void IServerStatusQuerier.BeginQuery(ServerStatusQueryParameter para)
        {
            var eventArgs = new ServerStatusQueryEventArgs {
                Parameter = para,
                QueryId = Interlocked.Increment(ref this.lastQueryId),
            };
            ThreadPool.QueueUserWorkItem(QueryServerStatus, eventArgs);
        }

        /// <summary>
        /// Synchronous path. long.MaxValue is never below lastQueryId, so the staleness checks
        /// never cancel it. It skips parameter validation, the delay, the running counter and all
        /// events, and empty input comes back as an error message in the result.
        /// </summary>
        ServerStatusQueryResult IServerStatusQuerier.Query(ServerStatusQueryParameter para)
        {
            long queryId = long.MaxValue;
            return GetServerStatus(queryId, para);
        }

        /// <summary>
        /// True while at least one asynchronous query has been counted and has not yet exited.
        /// </summary>
        bool IServerStatusQuerier.IsRunning()
        {
            if (this.IsRunningCountZero())
            {
                return false;
            }
            return true;
        }
        #endregion

        #region IServiceProvider Implementation
        /// <summary>
        /// Types not registered in the container fall back to the parent provider passed to the
        /// constructor.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }
            return null;
        }
        #endregion
    }
}
