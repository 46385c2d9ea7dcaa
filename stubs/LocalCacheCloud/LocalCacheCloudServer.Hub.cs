// The command hub part of the LocalCache cloud stand-in (021's command channel). Two ways in, one set of answers:
//  - the SignalR hub /CommandHub on this server's port: negotiate, then Server-Sent Events or long polling with the
//    JSON hub protocol (WebSockets are not offered: Mono's HttpListener cannot accept them), client method "Message";
//  - a TCP listener (StartTcp, 127.0.0.1): CommandData as JSON, one per line, out; "\0"-terminated commands in;
//    the invocations there carry a request id after the command name and are answered by "<command>result\r\n<id>".
// Each new connection gets "verify". auth is answered "authresult" Ok only for a device token issued by
// IssueDeviceToken and an access token issued by the OAuth part; setip, getbuild, deviceupdatestatus and
// GetDownloadUrls are answered from what the test gave (Builds, DeviceUpdateResult, DownloadUrls); every command
// received is kept in HubMessages, and Push sends any command to every connection.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElvaRia.Stubs.LocalCacheCloud
{
    public partial class LocalCacheCloudServer
    {
        private const char RecordSeparator = '\u001e';
        private readonly ConcurrentDictionary<string, HubClient> _hubClients = new ConcurrentDictionary<string, HubClient>();
        private readonly ConcurrentDictionary<CommandConnection, bool> _connections = new ConcurrentDictionary<CommandConnection, bool>();
        private TcpListener _tcpListener;
        private Timer _hubTimer;
        private bool _hubWasListening;
        private int _hubTicks;

        /// <summary>Device tokens issued (token → device name).</summary>
        public ConcurrentDictionary<string, string> DeviceTokens { get; } = new ConcurrentDictionary<string, string>();

        /// <summary>Commands received from caches on either channel ("command\r\narg..."; request ids left out), in order.</summary>
        public ConcurrentQueue<string> HubMessages { get; } = new ConcurrentQueue<string>();

        /// <summary>getbuild answers: version label → build (as VersionBuild JSON).</summary>
        public ConcurrentDictionary<string, object> Builds { get; } = new ConcurrentDictionary<string, object>();

        /// <summary>GetDownloadUrls answers: download id → urls.</summary>
        public ConcurrentDictionary<string, string[]> DownloadUrls { get; } = new ConcurrentDictionary<string, string[]>();

        /// <summary>Result of deviceupdatestatus (a DeviceUpdateStatusResult name).</summary>
        public string DeviceUpdateResult { get; set; } = "Ok";

        /// <summary>Port of the TCP listener once StartTcp ran.</summary>
        public int TcpPort { get; private set; }

        /// <summary>Connections that passed auth, on both channels.</summary>
        public int AuthenticatedConnections => _connections.Keys.Count(c => c.Authenticated);

        public string IssueDeviceToken(string deviceName)
        {
            var token = Guid.NewGuid().ToString("N");
            DeviceTokens[token] = deviceName;
            return token;
        }

        /// <summary>Starts the TCP listener of the Netty channel on 127.0.0.1 (a free port for 0).</summary>
        public LocalCacheCloudServer StartTcp(int port = 0)
        {
            _tcpListener = new TcpListener(IPAddress.Loopback, port);
            _tcpListener.Start();
            TcpPort = ((IPEndPoint)_tcpListener.LocalEndpoint).Port;
            new Thread(AcceptTcp) { IsBackground = true, Name = "LocalCacheCloud TCP" }.Start();
            return this;
        }

        /// <summary>Sends a command ("name\r\narg...") with its data to every connection.</summary>
        public void Push(string message, object data = null)
        {
            foreach (var connection in _connections.Keys)
                connection.Send(message, data);
        }

        /// <summary>Closes every connection, as a restarted hub would.</summary>
        public void DropConnections()
        {
            foreach (var connection in _connections.Keys)
                connection.Close();
        }

        partial void MapHub()
        {
            _hubTimer = new Timer(_ => HubTick(), null, 500, 500);

            Map("POST", "/CommandHub/negotiate", context =>
            {
                var client = new HubClient(this);
                _hubClients[client.Id] = client;
                ReplyJson(context, 200, new
                {
                    connectionId = client.Id,
                    availableTransports = new object[]
                    {
                        new { transport = "ServerSentEvents", transferFormats = new[] { "Text" } },
                        new { transport = "LongPolling", transferFormats = new[] { "Text", "Binary" } }
                    }
                });
            });

            Map("GET", "/CommandHub", context =>
            {
                if (!_hubClients.TryGetValue(context.Request.QueryString["id"] ?? "", out var client))
                {
                    Reply(context, 404, "text/plain", "No Connection with that ID");
                    return;
                }

                if ((context.Request.Headers["Accept"] ?? "").Contains("text/event-stream"))
                    client.ServeEvents(context);
                else
                    client.ServePoll(context);
            });

            Map("POST", "/CommandHub", context =>
            {
                if (!_hubClients.TryGetValue(context.Request.QueryString["id"] ?? "", out var client))
                {
                    Reply(context, 404, "text/plain", "No Connection with that ID");
                    return;
                }

                var body = ReadBody(context);
                Reply(context, 200, "text/plain", "");
                client.Receive(body);
            });

            Map("DELETE", "/CommandHub", context =>
            {
                if (_hubClients.TryGetValue(context.Request.QueryString["id"] ?? "", out var client))
                    client.Close();
                Reply(context, 202, "text/plain", "");
            });
        }

        /// <summary>
        /// Pings the SignalR clients every 10 s (they give up on a silent server after 30 s), and closes
        /// the TCP listener and every connection once the server is disposed.
        /// </summary>
        private void HubTick()
        {
            if (_listener.IsListening)
            {
                _hubWasListening = true;
                if (++_hubTicks % 20 == 0)
                {
                    foreach (var client in _hubClients.Values.Where(c => c.Handshaken))
                        client.Enqueue("{\"type\":6}");
                }

                return;
            }

            if (!_hubWasListening) return;
            _hubTimer.Dispose();
            try { _tcpListener?.Stop(); } catch (Exception) { }
            DropConnections();
            foreach (var client in _hubClients.Values)
                client.Close();
        }

        private void AcceptTcp()
        {
            while (true)
            {
                TcpClient tcp;
                try { tcp = _tcpListener.AcceptTcpClient(); }
                catch (Exception) { return; }
                var client = new TcpCommandClient(this, tcp);
                new Thread(client.ReadLoop) { IsBackground = true, Name = "LocalCacheCloud TCP client" }.Start();
            }
        }

        private void OnConnected(CommandConnection connection)
        {
            _connections[connection] = true;
            connection.Send("verify", null, 1250);
        }

        private void OnClosed(CommandConnection connection)
        {
            _connections.TryRemove(connection, out _);
            if (connection is HubClient hubClient)
                _hubClients.TryRemove(hubClient.Id, out _);
        }

        /// <summary>Answers one command; the result is what an invocation returns (null for sends).</summary>
        private object RunCommand(CommandConnection connection, string name, IList<string> args)
        {
            HubMessages.Enqueue(string.Join("\r\n", new[] { name }.Concat(args)));
            string Arg(int i) => i < args.Count ? args[i] : null;
            switch (name)
            {
                case "auth":
                    var result = Arg(0) == null || !DeviceTokens.ContainsKey(Arg(0)) ? "DeviceNotFound"
                        : !IsAccessTokenValid(Arg(1)) ? "TokenNotFound" : "Ok";
                    connection.Authenticated = result == "Ok";
                    connection.Send("authresult\r\n" + result, null, connection.Authenticated ? 2100 : 4010);
                    return null;
                case "ping":
                    connection.Send("pong", null);
                    return null;
                case "setip":
                    connection.Send("setipresult\r\n" + Arg(0) + "\r\n" + (connection.Authenticated ? "Ok" : "SessionDataNotFound"), null);
                    return null;
                case "getbuild":
                    Builds.TryGetValue(Arg(1) ?? "", out var build);
                    connection.Send("getbuildresult\r\n" + Arg(0), build);
                    return null;
                case "deviceupdatestatus":
                    return new { Result = DeviceUpdateResult };
                case "GetDownloadUrls":
                    return DownloadUrls.TryGetValue(Arg(0) ?? "", out var urls)
                        ? new { Urls = urls, IsError = false, ErrorMessage = (string)null }
                        : new { Urls = new string[0], IsError = true, ErrorMessage = "Unknown download " + Arg(0) };
                default:
                    return null;
            }
        }

        private abstract class CommandConnection
        {
            protected readonly LocalCacheCloudServer Server;
            public bool Authenticated { get; set; }

            protected CommandConnection(LocalCacheCloudServer server)
            {
                Server = server;
            }

            public abstract void Send(string message, object data, int status = 2000);
            public abstract void Close();
        }

        /// <summary>One SignalR connection: messages to the cache wait in a queue for its event stream or next poll.</summary>
        private sealed class HubClient : CommandConnection
        {
            private readonly BlockingCollection<string> _outgoing = new BlockingCollection<string>();
            private readonly StringBuilder _incoming = new StringBuilder();
            private bool _polled;
            private volatile bool _closed;

            public string Id { get; } = Guid.NewGuid().ToString("N");
            public bool Handshaken { get; private set; }

            public HubClient(LocalCacheCloudServer server) : base(server)
            {
            }

            public void Enqueue(string record)
            {
                if (!_closed) _outgoing.Add(record + RecordSeparator);
            }

            public override void Send(string message, object data, int status = 2000)
            {
                Enqueue(JsonConvert.SerializeObject(new { type = 1, target = "Message", arguments = new object[] { new { Message = message, Status = status, Data = data } } }));
            }

            public override void Close()
            {
                if (_closed) return;
                Enqueue("{\"type\":7}");
                _closed = true;
                _outgoing.CompleteAdding();
                Server.OnClosed(this);
            }

            public void ServeEvents(HttpListenerContext context)
            {
                context.Response.ContentType = "text/event-stream";
                context.Response.Headers["Cache-Control"] = "no-cache";
                context.Response.SendChunked = true;
                var output = context.Response.OutputStream;
                try
                {
                    // An empty event sends the headers at once: the client starts sending only then.
                    Write(output, "data: \r\n\r\n");
                    foreach (var record in _outgoing.GetConsumingEnumerable())
                        Write(output, "data: " + record + "\r\n\r\n");
                }
                catch (Exception)
                {
                    Close();
                }

                try { context.Response.Close(); } catch (Exception) { }
            }

            public void ServePoll(HttpListenerContext context)
            {
                if (_closed && _outgoing.Count == 0)
                {
                    Reply(context, 204, "text/plain", "");
                    return;
                }

                var records = new StringBuilder();
                if (!_polled)
                {
                    // The first poll only finishes opening the connection.
                    _polled = true;
                }
                else if (_outgoing.TryTake(out var first, 20000))
                {
                    records.Append(first);
                    while (_outgoing.TryTake(out var next))
                        records.Append(next);
                }
                else if (_closed)
                {
                    Reply(context, 204, "text/plain", "");
                    return;
                }

                Reply(context, 200, "application/octet-stream", records.ToString());
            }

            public void Receive(string text)
            {
                List<string> records;
                lock (_incoming)
                {
                    _incoming.Append(text);
                    var all = _incoming.ToString();
                    var end = all.LastIndexOf(RecordSeparator);
                    if (end < 0) return;
                    records = all.Substring(0, end).Split(RecordSeparator).ToList();
                    _incoming.Remove(0, end + 1);
                }

                foreach (var record in records)
                {
                    if (!Handshaken)
                    {
                        Handshaken = true;
                        Enqueue("{}");
                        Server.OnConnected(this);
                        continue;
                    }

                    var message = JObject.Parse(record);
                    switch ((int)message["type"])
                    {
                        case 1:
                            var args = ((JArray)message["arguments"] ?? new JArray()).Select(a => a.Type == JTokenType.Null ? null : a.ToString()).ToList();
                            var result = Server.RunCommand(this, (string)message["target"], args);
                            var invocationId = (string)message["invocationId"];
                            if (invocationId != null)
                                Enqueue(JsonConvert.SerializeObject(new { type = 3, invocationId, result }));
                            break;
                        case 7:
                            Close();
                            break;
                    }
                }
            }

            private static void Write(Stream output, string text)
            {
                var bytes = Encoding.UTF8.GetBytes(text);
                output.Write(bytes, 0, bytes.Length);
                output.Flush();
            }
        }

        /// <summary>One TCP connection of the Netty channel.</summary>
        private sealed class TcpCommandClient : CommandConnection
        {
            private static readonly HashSet<string> Invocations = new HashSet<string> { "deviceupdatestatus", "GetDownloadUrls" };
            private readonly TcpClient _tcp;
            private readonly NetworkStream _stream;
            private readonly object _writeLock = new object();

            public TcpCommandClient(LocalCacheCloudServer server, TcpClient tcp) : base(server)
            {
                _tcp = tcp;
                _stream = tcp.GetStream();
            }

            public override void Send(string message, object data, int status = 2000)
            {
                var bytes = Encoding.UTF8.GetBytes(JsonConvert.SerializeObject(new { Message = message, Status = status, Data = data }) + "\r\n");
                try
                {
                    lock (_writeLock) _stream.Write(bytes, 0, bytes.Length);
                }
                catch (Exception)
                {
                    Close();
                }
            }

            public override void Close()
            {
                Server.OnClosed(this);
                try { _tcp.Close(); } catch (Exception) { }
            }

            public void ReadLoop()
            {
                Server.OnConnected(this);
                var pending = new List<byte>();
                var buffer = new byte[8192];
                try
                {
                    int read;
                    while ((read = _stream.Read(buffer, 0, buffer.Length)) > 0)
                    {
                        for (var i = 0; i < read; i++)
                        {
                            if (buffer[i] != 0)
                            {
                                pending.Add(buffer[i]);
                                continue;
                            }

                            var values = Encoding.UTF8.GetString(pending.ToArray()).Trim().Split(new[] { "\r\n" }, StringSplitOptions.None);
                            pending.Clear();
                            if (Invocations.Contains(values[0]) && values.Length > 1)
                            {
                                var result = Server.RunCommand(this, values[0], values.Skip(2).ToList());
                                Send(values[0] + "result\r\n" + values[1], result);
                            }
                            else
                            {
                                Server.RunCommand(this, values[0], values.Skip(1).ToList());
                            }
                        }
                    }
                }
                catch (Exception)
                {
                }

                Close();
            }
        }
    }
}
