/*
 * Wraps an ASP.NET Core SignalR hub connection behind a socket-client interface. ConnectAsync
 * builds a connection to the base URL, optionally limits its transports, applies the proxy from
 * the provider, and routes "Message" pushes to DataReceived. SendData and InvokeAsync parse a
 * command string with CommandFormatter.Extract, choose the hub method from the first token, check
 * the argument count and call the hub. One semaphore serializes connect, send, invoke and teardown
 * around the shared _connection field. A close that is not an error-free, requested disconnect is
 * reported through ExceptionOccurred.
 */
using ElvaRia.LocalCache.Common.Logging;
using ElvaRia.LocalCache.Common.Logging.Extensions;
using ElvaRia.LocalCache.Common.Proxy;
using ElvaRia.LocalCache.Sockets.Exceptions;
using ElvaRia.LocalCache.Sockets.Models;
using ElvaRia.LocalCache.Sockets.Models.EventArguments;
using ElvaRia.LocalCache.Sockets.Utils;
using Microsoft.AspNetCore.Http.Connections;
using Microsoft.AspNetCore.Http.Connections.Client;
using Microsoft.AspNetCore.SignalR.Client;
using Microsoft.Extensions.Logging;
using System;
using System.Threading;
using System.Threading.Tasks;
using ISocketClient = ElvaRia.LocalCache.Sockets.Abstractions.ISocketClient;

namespace ElvaRia.LocalCache.Sockets.Implementations.SignalR;

public class SignalRClient : ISocketClient
{
    /// <summary>
    /// Initial and maximum count of 1, so it works as an async mutex for every change to
    /// _connection and every call made on it.
    /// </summary>
    private readonly SemaphoreSlim _connectionLockSlim = new(1, 1);
    private readonly Uri _baseUrl;
    private readonly SignalRClientOptions _options;
    private readonly IProxyProvider _proxyProvider;
    private readonly ILogger<SignalRClient> _logger;

    private HubConnection? _connection;
    /// <summary>
    /// Volatile because it is written by DisconnectAsync and ConnectAsync but read in the Closed
    /// callback, which does not take the lock.
    /// </summary>
    private volatile bool _disconnectEnforced;

    protected bool Disposed;

    public event EventHandler<ExceptionEventArgs>? ExceptionOccurred;
    public event EventHandler<DataReceivedEventArgs>? DataReceived;
    public event EventHandler<IdleStateEventArgs>? IdleStateTriggered;

    public SignalRClient(
        Uri baseUrl,
        SignalRClientOptions options,
        IProxyProvider proxyProvider,
        ILoggerFactory loggerFactory
    )
    {
        _baseUrl = baseUrl ?? throw new ArgumentNullException(nameof(baseUrl));
        _options = options;
        _proxyProvider = proxyProvider;
        _logger = loggerFactory.CreateLogger<SignalRClient>();
    }

    public void Dispose()
    {
        Dispose(true);
        GC.SuppressFinalize(this);
    }

    protected virtual void Dispose(bool disposing)
    {
        if (Disposed)
            return;

        // Blocks on the async teardown; Dispose(false) only marks the object disposed.
        if (disposing)
            DisposeConnectionAsync().Wait();

        Disposed = true;
    }

    public async Task ConnectAsync()
    {
        // Cleared before taking the lock, so a later close of the new connection counts as
        // unexpected unless DisconnectAsync is called again.
        _disconnectEnforced = false;

        HubConnection? connection = null;

        await _connectionLockSlim.WaitAsync().ConfigureAwait(continueOnCapturedContext: false);
        try
        {
            // An unexpected close leaves _connection set, so this check returns early until the
            // old connection is torn down, which ReconnectAsync does first.
            if (_connection is { })
            {
                _logger.LogDebug("SignalR already connected");
                return;
            }

            // Copied to a local for the WithUrl callback; when it is null, Transports is left as
            // the client library sets it.
            var transportType = _options.TransportType;
            
            connection = new HubConnectionBuilder()
                .WithUrl(_baseUrl, options =>
                {
                    if (transportType is { })
                        options.Transports = transportType.Value;

                    options.Proxy = _proxyProvider.GetHttpProxy();
                })
                .Build();

            // Server calls named "Message" are deserialized into CommandData and raised through
            // DataReceived.
            connection.On<CommandData>("Message", DataReceivedHandler);

            connection.Closed += OnClosedAsync;

            _logger.LogDebug("Starting SignalR connection with transport {TransportType}...", transportType.ToLogString());

            await connection.StartAsync().ConfigureAwait(continueOnCapturedContext: false);

            _logger.LogDebug("SignalR connection established");

            // Stored only after StartAsync succeeds, so a failed start never leaves a half-built
            // connection in the field.
            _connection = connection;
        }
        catch
        {
            // Disposes a connection that was built but failed to start; the original exception is
            // then rethrown to the caller.
            if (connection is { })
                await connection.DisposeAsync().ConfigureAwait(continueOnCapturedContext: false);

            _logger.LogDebug("Failed to start SignalR connection");
            
            throw;
        }
        finally
        {
            _connectionLockSlim.Release();
        }
    }

    public async Task ReconnectAsync()
    {
        // DisposeConnectionAsync removes the Closed handler before disposing, so tearing down the
        // old connection raises no ExceptionOccurred.
        await DisconnectAsync().ConfigureAwait(continueOnCapturedContext: false);
        await ConnectAsync().ConfigureAwait(continueOnCapturedContext: false);
    }

    public Task DisconnectAsync()
    {
        _disconnectEnforced = true;
        return DisposeConnectionAsync();
    }

    public async Task SendData(string data)
    {
        // values[0] is the hub method and the rest are its arguments. For example, "setip" needs
        // four arguments, so at least five entries.
        var values = CommandFormatter.Extract(data);
        if (values is null)
            throw new ArgumentNullException(nameof(values));

        await _connectionLockSlim.WaitAsync().ConfigureAwait(continueOnCapturedContext: false);
        try
        {
            if (_connection is null)
                throw new ArgumentNullException(nameof(_connection));

            // Each case sends a fixed number of arguments and ignores extra entries: "auth" with
            // four entries sends only values[1] and values[2].
            switch (values[0])
            {
                case "ping":
                    await _connection.SendAsync(values[0]);
                    break;

                case "disconnect":
                    // Invoked, so this returns once the hub has it: SendAsync returns once the message
                    // is queued, and the close that follows a disconnect drops what is still queued.
                    await _connection.InvokeAsync(values[0]);
                    break;
                
                case "auth":
                case "stats":
                case "getbuild":
                case "downloadstatus":
                case "downloadprogress":
                case "invalidateresult":
                    if (values.Length < 3)
                        throw new MissingArgumentException(values[0]);
                    await _connection.SendAsync(values[0], values[1], values[2]);
                    break;

                case "setip":
                    if (values.Length < 5)
                        throw new MissingArgumentException(values[0]);
                    await _connection.SendAsync(values[0], values[1], values[2], values[3], values[4]);
                    break;

                default:
                    throw new InvalidCommandException(values[0]);
            }
        }
        finally
        {
            _connectionLockSlim.Release();
        }
    }

    /// <summary>
    /// Uses the same parsing and lock as SendData but awaits the hub's reply. The lock is held
    /// until that reply arrives, so other sends wait.
    /// </summary>
    public async Task<TResult?> InvokeAsync<TResult>(string data)
    {
        var values = CommandFormatter.Extract(data);
        if (values is null)
            throw new ArgumentNullException(nameof(values));

        await _connectionLockSlim.WaitAsync().ConfigureAwait(continueOnCapturedContext: false);
        try
        {
            if (_connection is null)
                throw new ArgumentNullException(nameof(_connection));

            switch (values[0])
            {
                case "GetDownloadUrls":
                    if (values.Length < 2)
                        throw new MissingArgumentException(values[0]);
                    return await _connection.InvokeAsync<TResult>(values[0], values[1]);

                case "deviceupdatestatus":
                    if (values.Length < 3)
                        throw new MissingArgumentException(values[0]);
                    return await _connection.InvokeAsync<TResult>(values[0], values[1], values[2]);

                default:
                    throw new InvalidCommandException(values[0]);
            }
        }
        finally
        {
            _connectionLockSlim.Release();
        }
    }

    private void DataReceivedHandler(CommandData data)
    {
        DataReceived?.Invoke(this, new DataReceivedEventArgs(data));
    }

    private async Task DisposeConnectionAsync()
    {
        // Unlocked fast exit. The check is repeated under the lock because another caller may
        // clear the field in between.
        if (_connection is null)
            return;

        await _connectionLockSlim.WaitAsync().ConfigureAwait(continueOnCapturedContext: false);
        try
        {
            if (_connection is null)
                return;

            // Unsubscribed before DisposeAsync so the close it causes never reaches OnClosedAsync.
            _connection.Closed -= OnClosedAsync;
            await _connection.DisposeAsync().ConfigureAwait(continueOnCapturedContext: false);
        }
        finally
        {
            // Cleared in finally, so the field is reset even if DisposeAsync throws.
            _connection = null;
            _connectionLockSlim.Release();
        }
    }

    private Task OnClosedAsync(Exception? exception)
    {
        // An error, or any close without a requested disconnect, is reported and the connection
        // stays in _connection. The event's exception is null when the close carried no error.
        if (exception is not null || !_disconnectEnforced)
        {
            _logger.LogDebug("SignalR connection closed unexpectedly.");
            ExceptionOccurred?.Invoke(this, new ExceptionEventArgs(exception));
            return Task.CompletedTask;
        }
        
        _logger.LogDebug("SignalR connection is closed.");
        // An error-free close after a requested disconnect is released through the same locked
        // teardown.
        return DisposeConnectionAsync();
    }
}
