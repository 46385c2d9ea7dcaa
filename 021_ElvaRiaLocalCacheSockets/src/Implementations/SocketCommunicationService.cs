using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using CommandRouter;
using ElvaRia.LocalCache.Common.Config.Application;
using ElvaRia.LocalCache.Common.Proxy;
using ElvaRia.LocalCache.Sockets.Abstractions;
using ElvaRia.LocalCache.Sockets.Exceptions;
using ElvaRia.LocalCache.Sockets.Implementations.Netty;
using ElvaRia.LocalCache.Sockets.Implementations.SignalR;
using ElvaRia.LocalCache.Sockets.Models;
using ElvaRia.LocalCache.Sockets.Models.Enums;
using ElvaRia.LocalCache.Sockets.Models.EventArguments;
using ElvaRia.LocalCache.Sockets.Utils;
using Microsoft.AspNetCore.Http.Connections;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;

namespace ElvaRia.LocalCache.Sockets.Implementations
{
    /// <summary>
    /// The command channel to the cloud: a SignalR client (transport from the connection method) or,
    /// for TcpSocket, a Netty client. The hub's "verify" leads to auth and its "authresult" to Ready;
    /// until then only connection commands (auth, disconnect) are sent. Every message from the cloud
    /// runs through the command router. A closed or failed connection is opened again after a pause,
    /// and an idle one is pinged.
    /// </summary>
    public class SocketCommunicationService : ICommunicationService, IDisposable
    {
        private readonly ICommandRunner _commandRunner;
        private readonly IProxyProvider _proxyProvider;
        private readonly IServiceProvider _services;
        private readonly ILoggerFactory _loggerFactory;
        private readonly ILogger<SocketCommunicationService> _logger;
        private readonly ConcurrentDictionary<string, SocketResponse> _responses = new ConcurrentDictionary<string, SocketResponse>();
        private readonly SemaphoreSlim _connectLock = new SemaphoreSlim(1, 1);
        private ISocketClient _client;
        private Uri _hostUrl;
        private int _status;
        private volatile bool _shutdown;
        private int _reconnectScheduled;

        /// <summary>
        /// Pause before a closed or failed connection is opened again.
        /// </summary>
        public TimeSpan ReconnectDelay { get; set; } = TimeSpan.FromSeconds(10);

        public AuthResult AuthError { get; set; }

        public event Func<Task> OnConnectedAsync;
        public event Func<Task> OnReadyAsync;

        public SocketCommunicationService(ICommandRunner commandRunner, IProxyProvider proxyProvider, IServiceProvider services, ILoggerFactory loggerFactory)
        {
            _commandRunner = commandRunner;
            _proxyProvider = proxyProvider;
            _services = services;
            _loggerFactory = loggerFactory;
            _logger = loggerFactory.CreateLogger<SocketCommunicationService>();
        }

        public void Connect(Uri hostUrl, SocketConnectionMethod connectionMethod = SocketConnectionMethod.Auto)
        {
            _shutdown = false;
            var client = connectionMethod == SocketConnectionMethod.TcpSocket
                ? (ISocketClient)new NettyClient(hostUrl.Host, hostUrl.Port)
                : new SignalRClient(hostUrl, new SignalRClientOptions { TransportType = GetTransportType(connectionMethod) }, _proxyProvider, _loggerFactory);
            client.DataReceived += OnDataReceived;
            client.ExceptionOccurred += OnExceptionOccurred;
            client.IdleStateTriggered += OnIdleStateTriggered;

            var old = Interlocked.Exchange(ref _client, client);
            _hostUrl = hostUrl;
            if (old != null)
            {
                Detach(old);
                Task.Run(() => CloseClient(old));
            }

            _logger.LogInformation("Connecting to {HostUrl} ({Method})", hostUrl, connectionMethod);
            Task.Run(() => ConnectInternal(client, false));
        }

        public Task Reconnect()
        {
            var client = _client;
            if (client == null || _shutdown)
            {
                return Task.CompletedTask;
            }

            return ConnectInternal(client, true);
        }

        public SocketConnectionStatus GetCurrentStatus() => (SocketConnectionStatus)Volatile.Read(ref _status);

        public void SetCurrentStatus(SocketConnectionStatus status)
        {
            var previous = (SocketConnectionStatus)Interlocked.Exchange(ref _status, (int)status);
            _logger.LogDebug("Socket status {Previous} -> {Status}", previous, status);
            if (status == SocketConnectionStatus.Ready && previous != SocketConnectionStatus.Ready)
            {
                // Raised apart from the command that made the channel ready: the handlers send
                // requests whose replies come through the same channel.
                Task.Run(() => RaiseAsync(OnReadyAsync, nameof(OnReadyAsync)));
            }
        }

        public async Task<bool> SendData(string data, bool connectionCommand = false)
        {
            var client = _client;
            var status = GetCurrentStatus();
            if (client == null || (!connectionCommand && status != SocketConnectionStatus.Ready))
            {
                _logger.LogDebug("Not sending {Command}. Socket status: {Status}", CommandFormatter.Extract(data)?.FirstOrDefault(), status);
                return false;
            }

            // Set before the auth goes out: its result may come back before SendData returns.
            if (connectionCommand && CommandFormatter.Extract(data)?.FirstOrDefault() == Strings.Commands.Auth)
            {
                SetCurrentStatus(SocketConnectionStatus.Authenticating);
            }

            try
            {
                await client.SendData(data).ConfigureAwait(false);
            }
            catch (CommunicationException e)
            {
                _logger.LogError(e, "Invalid command {Command}", CommandFormatter.Extract(data)?.FirstOrDefault());
                return false;
            }
            catch (Exception e)
            {
                _logger.LogWarning(e, "Failed to send {Command}", CommandFormatter.Extract(data)?.FirstOrDefault());
                SetCurrentStatus(SocketConnectionStatus.Error);
                ScheduleReconnect(client);
                return false;
            }

            return true;
        }

        public Task<TResult> InvokeAsync<TResult>(string data)
        {
            var client = _client;
            if (client == null || GetCurrentStatus() != SocketConnectionStatus.Ready)
            {
                throw new CommunicationException("The socket is not ready");
            }

            return client.InvokeAsync<TResult>(data);
        }

        /// <summary>
        /// Sends the disconnect command once (through the message sender) and closes the connection;
        /// no reconnect follows.
        /// </summary>
        public async Task ShutdownGracefully()
        {
            _shutdown = true;
            var client = _client;
            if (client == null)
            {
                return;
            }

            try
            {
                await _services.GetRequiredService<IServerMessageSender>().SendDisconnection().ConfigureAwait(false);
            }
            catch (Exception e)
            {
                _logger.LogWarning(e, "Failed to send disconnect");
            }

            SetCurrentStatus(SocketConnectionStatus.DisconnectInProgress);
            Detach(client);
            await CloseClient(client).ConfigureAwait(false);
            ReleaseResponses();
            SetCurrentStatus(SocketConnectionStatus.Disconnected);
        }

        public SocketResponse AddNewResponse()
        {
            var response = new SocketResponse();
            _responses[response.RequestId] = response;
            return response;
        }

        public SocketResponse TryGetResponse(string requestId)
        {
            return requestId != null && _responses.TryRemove(requestId, out var response) ? response : null;
        }

        public void Dispose()
        {
            _shutdown = true;
            var client = Interlocked.Exchange(ref _client, null);
            if (client != null)
            {
                Detach(client);
                client.Dispose();
            }

            ReleaseResponses();
        }

        #region Private Methods

        private static HttpTransportType? GetTransportType(SocketConnectionMethod connectionMethod)
        {
            switch (connectionMethod)
            {
                case SocketConnectionMethod.WebSocket: return HttpTransportType.WebSockets;
                case SocketConnectionMethod.ServerSentEvents: return HttpTransportType.ServerSentEvents;
                case SocketConnectionMethod.LongPolling: return HttpTransportType.LongPolling;
                default: return null;
            }
        }

        private async Task ConnectInternal(ISocketClient client, bool reconnect)
        {
            await _connectLock.WaitAsync().ConfigureAwait(false);
            try
            {
                if (client != _client || _shutdown) return;
                SetCurrentStatus(SocketConnectionStatus.ConnectInProgress);
                ReleaseResponses();
                if (reconnect)
                    await client.ReconnectAsync().ConfigureAwait(false);
                else
                    await client.ConnectAsync().ConfigureAwait(false);
                // Only from ConnectInProgress: the hub's verify may already have led to auth, or to Ready.
                Interlocked.CompareExchange(ref _status, (int)SocketConnectionStatus.Connected, (int)SocketConnectionStatus.ConnectInProgress);
                _logger.LogInformation("Connected to {HostUrl}", _hostUrl);
            }
            catch (Exception e)
            {
                _logger.LogWarning(e, "Failed to connect to {HostUrl}", _hostUrl);
                SetCurrentStatus(SocketConnectionStatus.Error);
                ScheduleReconnect(client);
                return;
            }
            finally
            {
                _connectLock.Release();
            }

            await RaiseAsync(OnConnectedAsync, nameof(OnConnectedAsync)).ConfigureAwait(false);
        }

        private void ScheduleReconnect(ISocketClient client)
        {
            if (_shutdown || client != _client || Interlocked.Exchange(ref _reconnectScheduled, 1) == 1)
            {
                return;
            }

            Task.Run(async () =>
            {
                await Task.Delay(ReconnectDelay).ConfigureAwait(false);
                Interlocked.Exchange(ref _reconnectScheduled, 0);
                if (!_shutdown && client == _client)
                {
                    await ConnectInternal(client, true).ConfigureAwait(false);
                }
            });
        }

        private void OnDataReceived(object sender, DataReceivedEventArgs e)
        {
            var message = e.Data?.Message;
            if (string.IsNullOrWhiteSpace(message))
            {
                return;
            }

            // Each command runs on its own: one may wait for a reply that arrives after it.
            Task.Run(async () =>
            {
                try
                {
                    var items = new Dictionary<string, object> { [Strings.Commands.DataContext] = e.Data.Data };
                    if (!await _commandRunner.RunAsync(message, items).ConfigureAwait(false))
                    {
                        _logger.LogWarning("Unknown command {Command}", CommandFormatter.Extract(message)?.FirstOrDefault());
                    }
                }
                catch (Exception exception)
                {
                    _logger.LogError(exception, "Command {Command} failed", CommandFormatter.Extract(message)?.FirstOrDefault());
                }
            });
        }

        private void OnExceptionOccurred(object sender, ExceptionEventArgs e)
        {
            _logger.LogWarning(e.Error, "Socket connection failed or closed");
            if (_shutdown || sender != _client) return;
            SetCurrentStatus(SocketConnectionStatus.Error);
            ReleaseResponses();
            ScheduleReconnect((ISocketClient)sender);
        }

        private void OnIdleStateTriggered(object sender, IdleStateEventArgs e)
        {
            if (GetCurrentStatus() != SocketConnectionStatus.Ready) return;
            _logger.LogDebug("Socket is idle ({State}). Sending ping", e.State);
            Task.Run(() => SendData(CommandFormatter.Format(Strings.Commands.Ping)));
        }

        private void Detach(ISocketClient client)
        {
            client.DataReceived -= OnDataReceived;
            client.ExceptionOccurred -= OnExceptionOccurred;
            client.IdleStateTriggered -= OnIdleStateTriggered;
        }

        private async Task CloseClient(ISocketClient client)
        {
            try
            {
                await client.DisconnectAsync().ConfigureAwait(false);
            }
            catch (Exception e)
            {
                _logger.LogDebug(e, "Failed to close the socket connection");
            }
            finally
            {
                client.Dispose();
            }
        }

        /// <summary>
        /// Requests still waiting for a reply get none (a null result) once the connection is gone.
        /// </summary>
        private void ReleaseResponses()
        {
            foreach (var requestId in _responses.Keys.ToList())
            {
                if (_responses.TryRemove(requestId, out var response))
                {
                    response.Completion.Set();
                }
            }
        }

        private async Task RaiseAsync(Func<Task> handlers, string name)
        {
            if (handlers == null) return;
            foreach (var handler in handlers.GetInvocationList().Cast<Func<Task>>())
            {
                try
                {
                    await handler().ConfigureAwait(false);
                }
                catch (Exception e)
                {
                    _logger.LogError(e, "{Event} handler failed", name);
                }
            }
        }

        #endregion
    }
}
