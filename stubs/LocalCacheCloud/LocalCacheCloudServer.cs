// Stand-in for the LocalCache cloud side that the LocalCache family talks to: one HttpListener on the
// loopback address (http://localhost:9090 by default, as 014's Development configuration names it).
// Each part adds its endpoints in its own partial file (LocalCacheCloudServer.Auth.cs: the OAuth
// token server); every answer is computed from the request and from what the stand-in issued.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Newtonsoft.Json;

namespace ElvaRia.Stubs.LocalCacheCloud
{
    public partial class LocalCacheCloudServer : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();
        private readonly Dictionary<string, Action<HttpListenerContext>> _routes = new Dictionary<string, Action<HttpListenerContext>>(StringComparer.OrdinalIgnoreCase);
        private Thread _thread;

        /// <summary>"METHOD /path" of each request, in order.</summary>
        public ConcurrentQueue<string> Requests { get; } = new ConcurrentQueue<string>();

        public int Port { get; }

        /// <summary>http://localhost:port</summary>
        public string BaseUrl => "http://localhost:" + Port;

        public LocalCacheCloudServer(int port = 0)
        {
            Port = port == 0 ? FreePort() : port;
            _listener.Prefixes.Add("http://localhost:" + Port + "/");
            _listener.Prefixes.Add("http://127.0.0.1:" + Port + "/");
            Map("GET", "/", c => Reply(c, 200, "text/plain", "LocalCacheCloud"));
            MapAuth();
            MapApi();
            MapHub();
        }

        partial void MapAuth();
        partial void MapApi();
        partial void MapHub();

        public LocalCacheCloudServer Start()
        {
            _listener.Start();
            _thread = new Thread(Listen) { IsBackground = true, Name = "LocalCacheCloud" };
            _thread.Start();
            return this;
        }

        /// <summary>Adds the handler of "METHOD /path" (the path without its query).</summary>
        public void Map(string method, string path, Action<HttpListenerContext> handler)
        {
            _routes[method + " " + path] = handler;
        }

        public void Dispose()
        {
            try { _listener.Stop(); _listener.Close(); } catch (ObjectDisposedException) { }
        }

        public static int FreePort()
        {
            var listener = new TcpListener(IPAddress.Loopback, 0);
            listener.Start();
            var port = ((IPEndPoint)listener.LocalEndpoint).Port;
            listener.Stop();
            return port;
        }

        public static string ReadBody(HttpListenerContext context)
        {
            using (var reader = new StreamReader(context.Request.InputStream, context.Request.ContentEncoding ?? Encoding.UTF8))
                return reader.ReadToEnd();
        }

        public static Dictionary<string, string> ReadForm(HttpListenerContext context)
        {
            // Parsed here rather than with System.Web's HttpUtility: under Mono that swaps the process's
            // configuration system for the web one, and app.config sections then read as empty.
            var values = new Dictionary<string, string>();
            foreach (var pair in ReadBody(context).Split(new[] { '&' }, StringSplitOptions.RemoveEmptyEntries))
            {
                var kv = pair.Split(new[] { '=' }, 2);
                values[Uri.UnescapeDataString(kv[0].Replace('+', ' '))] = kv.Length > 1 ? Uri.UnescapeDataString(kv[1].Replace('+', ' ')) : "";
            }
            return values;
        }

        public static void Reply(HttpListenerContext context, int status, string contentType, string body)
        {
            var bytes = Encoding.UTF8.GetBytes(body ?? "");
            context.Response.StatusCode = status;
            context.Response.ContentType = contentType;
            context.Response.ContentLength64 = bytes.Length;
            context.Response.OutputStream.Write(bytes, 0, bytes.Length);
            context.Response.Close();
        }

        public static void ReplyJson(HttpListenerContext context, int status, object body)
        {
            Reply(context, status, "application/json", JsonConvert.SerializeObject(body));
        }

        private void Listen()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext context;
                try
                {
                    context = _listener.GetContext();
                }
                catch (Exception)
                {
                    return;
                }
                ThreadPool.QueueUserWorkItem(_ => Handle(context));
            }
        }

        private void Handle(HttpListenerContext context)
        {
            var key = context.Request.HttpMethod + " " + context.Request.Url.AbsolutePath.TrimEnd('/');
            if (key.EndsWith(" "))
                key += "/";
            Requests.Enqueue(key);
            try
            {
                if (_routes.TryGetValue(key, out var handler))
                    handler(context);
                else
                    ReplyJson(context, 404, new { error = "not_found" });
            }
            catch (Exception e)
            {
                try { ReplyJson(context, 500, new { error = e.Message }); } catch (Exception) { }
            }
        }
    }
}
