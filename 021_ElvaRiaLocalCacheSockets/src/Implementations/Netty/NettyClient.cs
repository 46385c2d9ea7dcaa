/*
 * Connects to a cache server over TCP with DotNetty and carries text commands both ways.
 * ConnectAsync builds a bootstrap whose pipeline splits incoming bytes on line delimiters, decodes
 * them to strings and hands them to a TcpClientHandler built with this client; the Notify methods
 * are the public entry points for channel events. InvokeAsync adds a request id to an outgoing
 * command and parks a completion in a shared dictionary; NotifyDataReceived completes it when a
 * reply carries that id, and raises DataReceived for any other message. The channel field is
 * shared by the connect, close and send paths.
 */
using ElvaRia.LocalCache.Sockets.Abstractions;
using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Threading.Tasks;
using DotNetty.Codecs;
using DotNetty.Handlers.Timeout;
using DotNetty.Transport.Bootstrapping;
using DotNetty.Transport.Channels;
using DotNetty.Transport.Channels.Sockets;
using Newtonsoft.Json;
using ElvaRia.LocalCache.Sockets.Models;
using ElvaRia.LocalCache.Sockets.Models.EventArguments;
using ElvaRia.LocalCache.Sockets.Models.Enums;
using ElvaRia.LocalCache.Sockets.Utils;

namespace ElvaRia.LocalCache.Sockets.Implementations.Netty
{
    public class NettyClient : ISocketClient
    {
        /// <summary>
        /// Seconds without a read, without a write, and without either, before the IdleStateHandler
        /// added in CreateBootstrap fires an idle event.
        /// </summary>
        private const int ReadIdleTimeInSeconds = 40;

        private const int WriteIdleTimeInseconds = 50;

        private const int AllIdleTimeInSeconds = 100;

        /// <summary>
        /// Upper bound InvokeAsync waits for a reply before throwing TimeoutException.
        /// </summary>
        private static readonly TimeSpan InvokeTimeout = TimeSpan.FromSeconds(30);

        /// <summary>
        /// Waiting invocations keyed by request id; concurrent because InvokeAsync adds and removes
        /// entries on caller threads while NotifyDataReceived removes them as replies arrive.
        /// </summary>
        private readonly ConcurrentDictionary<string, TaskCompletionSource<CommandData>> _pendingInvocations =
            new ConcurrentDictionary<string, TaskCompletionSource<CommandData>>();

        private readonly string _host;

        private readonly int _port;

        private MultithreadEventLoopGroup _eventGroup;

        private Bootstrap _bootstrap;

        /// <summary>
        /// The live channel; while it is null, SendData sends nothing and InvokeAsync throws.
        /// </summary>
        private IChannel _bootstrapChannel;

        protected bool Disposed;

        public event EventHandler<ExceptionEventArgs> ExceptionOccurred;

        public event EventHandler<DataReceivedEventArgs> DataReceived;

        public event EventHandler<IdleStateEventArgs> IdleStateTriggered;

        public NettyClient(string host, int port)
        {
            _host = host;
            _port = port;

            // Created once per client and reused by every ConnectAsync and ReconnectAsync until
            // disposal.
            _eventGroup = new MultithreadEventLoopGroup();
        }

        public void Dispose()
        {
            Dispose(true);

            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (Disposed)
            {
                return;
            }

            if (disposing)
            {
                // Blocks until the event loops stop, with a 100 ms quiet period and a 1 second
                // timeout.
                _eventGroup?.ShutdownGracefullyAsync(TimeSpan.FromMilliseconds(100), TimeSpan.FromSeconds(1))
                    .Wait();

                _eventGroup = null;
                _bootstrapChannel = null;
                _bootstrap = null;
            }

            Disposed = true;
        }

        public async Task ConnectAsync()
        {
            CreateBootstrap();

            // Assigned once the connect completes; NotifyChannelActive may already have set the
            // same field.
            _bootstrapChannel = (_bootstrap == null)
                ? null
                : await _bootstrap.ConnectAsync(_host, _port)
                    .ConfigureAwait(false);
        }

        public async Task ReconnectAsync()
        {
            // The old channel is closed before a new bootstrap is built on the same event loop
            // group; it is let go first, so its closing is not taken for a lost connection.
            var channel = _bootstrapChannel;
            _bootstrapChannel = null;
            await (channel?.CloseAsync() ?? Task.CompletedTask)
                .ConfigureAwait(false);

            await ConnectAsync()
                .ConfigureAwait(false);
        }

        public Task DisconnectAsync()
        {
            var channel = _bootstrapChannel;
            // Cleared before closing so NotifyChannelClosed sees a different channel and raises no
            // exception.
            _bootstrapChannel = null;
            return (channel?.CloseAsync() ?? Task.CompletedTask);
        }

        public Task SendData(string data)
        {
            // A NUL character is appended to every message; with no channel a completed task is
            // returned and nothing is written.
            var dataWithDelimeter = data + "\0";

            return (_bootstrapChannel?.WriteAndFlushAsync(dataWithDelimeter)
                    ?? Task.CompletedTask);
        }

        /// <summary>
        /// Sends the command with a new request id after its name and waits for the reply whose
        /// second line is that id; the reply's data is the result.
        /// </summary>
        public async Task<TResult> InvokeAsync<TResult>(string data)
        {
            var values = CommandFormatter.Extract(data);
            if (values is null)
                throw new ArgumentNullException(nameof(values));
            if (_bootstrapChannel == null)
                throw new InvalidOperationException("Not connected");

            // A fresh GUID per call keeps concurrent invocations of the same command apart.
            var requestId = Guid.NewGuid().ToString();
            // Continuations run asynchronously, so whoever calls NotifyDataReceived does not run
            // the rest of this method inline.
            var completion = new TaskCompletionSource<CommandData>(TaskCreationOptions.RunContinuationsAsynchronously);
            _pendingInvocations[requestId] = completion;
            try
            {
                // Example: if Extract gives ["get", "k1"], Format receives "get" and [requestId,
                // "k1"], putting the id where NotifyDataReceived reads it as values[1].
                await SendData(CommandFormatter.Format(values[0], new object[] { requestId }.Concat(values.Skip(1)).ToArray()))
                    .ConfigureAwait(false);
                if (await Task.WhenAny(completion.Task, Task.Delay(InvokeTimeout)).ConfigureAwait(false) != completion.Task)
                    throw new TimeoutException($"No reply to '{values[0]}'");

                // Result does not block here because WhenAny has shown the task is complete.
                var reply = completion.Task.Result.Data;
                // A null Data yields default(TResult), such as null or 0; otherwise its string
                // form is parsed as JSON.
                return reply == null ? default : JsonConvert.DeserializeObject<TResult>(reply.ToString());
            }
            finally
            {
                // Runs on success, timeout and send failure alike, so a reply arriving after a
                // timeout finds no entry and goes to DataReceived.
                _pendingInvocations.TryRemove(requestId, out _);
            }
        }

        public void NotifyExceptionCaught(Exception e)
        {
            ExceptionOccurred?.Invoke(this, new ExceptionEventArgs(e));
        }

        /// <summary>
        /// The new channel is taken as soon as it is connected: the server's first message (verify)
        /// may be answered before ConnectAsync returns.
        /// </summary>
        public void NotifyChannelActive(IChannel channel)
        {
            _bootstrapChannel = channel;
        }

        /// <summary>
        /// The current channel closed without DisconnectAsync or ReconnectAsync: the server went away.
        /// </summary>
        public void NotifyChannelClosed(IChannel channel)
        {
            if (channel != null && channel == _bootstrapChannel)
            {
                NotifyExceptionCaught(new ClosedChannelException());
            }
        }

        public void NotifyDataReceived(CommandData data)
        {
            var values = CommandFormatter.Extract(data?.Message);
            // Removing the entry means a second reply with the same id falls through to
            // DataReceived; messages with fewer than two values are never treated as replies.
            if (values != null && values.Length > 1 && _pendingInvocations.TryRemove(values[1], out var completion))
            {
                completion.TrySetResult(data);
                return;
            }

            DataReceived?.Invoke(this, new DataReceivedEventArgs(data));
        }

        public void NotifyIdleTriggered(SocketIdleState state)
        {
            IdleStateTriggered?.Invoke(this, new IdleStateEventArgs(state));
        }

        private void CreateBootstrap()
        {
            _bootstrap = null;
            _bootstrapChannel = null;

            // TcpNodelay turns off Nagle's algorithm so short commands go out without batching
            // delay.
            _bootstrap = new Bootstrap()
                .Group(_eventGroup)
                .Channel<TcpSocketChannel>()
                .Option(ChannelOption.TcpNodelay, true)
                .Handler(new ActionChannelInitializer<ISocketChannel>(channel =>
                    {
                        channel.Pipeline
                            .AddLast("idleStateHandler", 
                                new IdleStateHandler(ReadIdleTimeInSeconds, WriteIdleTimeInseconds, AllIdleTimeInSeconds));

                        // Splits incoming bytes at line endings; a frame over 8192 bytes raises a
                        // too-long-frame error instead of being passed on.
                        channel.Pipeline
                            .AddLast(new DelimiterBasedFrameDecoder(8192, Delimiters.LineDelimiter()));

                        channel.Pipeline
                            .AddLast(new StringEncoder(), new StringDecoder());

                        // Last in the pipeline, so it receives decoded strings and idle events
                        // from the handlers above.
                        channel.Pipeline
                            .AddLast("channel_handler", new TcpClientHandler(this));
                    }
                ));

        }
    }
}
