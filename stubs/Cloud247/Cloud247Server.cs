// Stand-in for the ElvaRia 24-7 cloud services, which cannot be reached here: the conversion queue that 001's
// QueueClient talks to (POST .../queue, GET .../requeue/{region}) and the EPG monitor (POST .../programs/notfound).
// It listens on 127.0.0.1 only and also answers requests sent to it as an HTTP proxy (absolute request targets,
// e.g. the fixed http://monitor-au.example:6628/ addresses), routing them by path alone. Its answers are computed
// from the requests: a programme the queue received is known to the monitor; requeue items are those the test gives.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using Newtonsoft.Json.Linq;

namespace Cloud247
{
    public sealed class Cloud247Server : IDisposable
    {
        private readonly TcpListener listener = new TcpListener(IPAddress.Loopback, 0);
        private readonly ConcurrentDictionary<string, ConcurrentQueue<JObject>> requeue = new ConcurrentDictionary<string, ConcurrentQueue<JObject>>(StringComparer.OrdinalIgnoreCase);
        private volatile bool running;

        /// <summary>The enqueue requests received (Programme, CaptionCompositePageId, RequeueId, ConversionProfiles).</summary>
        public ConcurrentQueue<JObject> Enqueued { get; } = new ConcurrentQueue<JObject>();

        /// <summary>"METHOD target" of every request, as received.</summary>
        public ConcurrentQueue<string> Requests { get; } = new ConcurrentQueue<string>();

        public int Port => ((IPEndPoint)listener.LocalEndpoint).Port;

        /// <summary>The queue end point, and the proxy address for the monitor's fixed URLs.</summary>
        public string Address => "http://127.0.0.1:" + Port + "/";

        public Cloud247Server Start()
        {
            listener.Start();
            running = true;
            new Thread(AcceptLoop) { IsBackground = true, Name = "Cloud247" }.Start();
            return this;
        }

        /// <summary>Queues an item for GET requeue/{region}; its properties are those of the client's RequeueItem.</summary>
        public void AddRequeueItem(string region, object item)
        {
            requeue.GetOrAdd(region, _ => new ConcurrentQueue<JObject>()).Enqueue(JObject.FromObject(item));
        }

        public void Dispose()
        {
            running = false;
            listener.Stop();
        }

        private void AcceptLoop()
        {
            while (running)
            {
                TcpClient client;
                try { client = listener.AcceptTcpClient(); }
                catch { return; }
                ThreadPool.QueueUserWorkItem(_ => Serve(client));
            }
        }

        private void Serve(TcpClient client)
        {
            using (client)
            {
                try
                {
                    var stream = client.GetStream();
                    string head = ReadHead(stream);
                    string[] lines = head.Split(new[] { "\r\n" }, StringSplitOptions.None);
                    string[] requestLine = lines[0].Split(' ');
                    var headers = lines.Skip(1).Where(l => l.Contains(":"))
                        .ToDictionary(l => l.Substring(0, l.IndexOf(':')).Trim(), l => l.Substring(l.IndexOf(':') + 1).Trim(), StringComparer.OrdinalIgnoreCase);
                    if (headers.TryGetValue("Expect", out string expect) && expect.StartsWith("100", StringComparison.Ordinal))
                        Write(stream, "HTTP/1.1 100 Continue\r\n\r\n");
                    int length = headers.TryGetValue("Content-Length", out string len) ? int.Parse(len) : 0;
                    var body = new byte[length];
                    for (int read = 0; read < length;)
                    {
                        int n = stream.Read(body, read, length - read);
                        if (n == 0) break;
                        read += n;
                    }
                    Requests.Enqueue(requestLine[0] + " " + requestLine[1]);
                    string path = requestLine[1].StartsWith("http", StringComparison.OrdinalIgnoreCase) ? new Uri(requestLine[1]).AbsolutePath : requestLine[1];
                    Answer(stream, requestLine[0], path.TrimEnd('/'), Encoding.UTF8.GetString(body));
                }
                catch (Exception ex)
                {
                    System.Diagnostics.Trace.WriteLine("Cloud247 stand-in: " + ex);
                }
            }
        }

        private void Answer(Stream stream, string method, string path, string body)
        {
            if (method == "POST" && path.EndsWith("/queue", StringComparison.OrdinalIgnoreCase))
            {
                var item = JObject.Parse(body);
                string programId = (string)item.SelectToken("Programme.ProgramId");
                if (string.IsNullOrEmpty(programId)) { Respond(stream, "400 Bad Request", "{\"error\":\"Programme.ProgramId is missing\"}"); return; }
                Enqueued.Enqueue(item);
                Respond(stream, "200 OK", "true");
            }
            else if (method == "GET" && path.IndexOf("/requeue/", StringComparison.OrdinalIgnoreCase) >= 0)
            {
                string region = path.Substring(path.LastIndexOf('/') + 1);
                if (requeue.TryGetValue(region, out var items) && items.TryDequeue(out JObject item))
                    Respond(stream, "200 OK", item.ToString());
                else
                    Respond(stream, "204 No Content", null);
            }
            else if (method == "POST" && path.EndsWith("/programs/notfound", StringComparison.OrdinalIgnoreCase))
            {
                var expected = JObject.Parse(body);
                var known = new HashSet<string>(Enqueued.Select(e => (string)e.SelectToken("Programme.ProgramId")), StringComparer.OrdinalIgnoreCase);
                var ids = expected["ProgramIds"] is JArray array ? array.Select(t => (string)t) : Enumerable.Empty<string>();
                var missing = new JObject
                {
                    ["FileName"] = (string)expected["FileName"] ?? "",
                    ["ProgramIds"] = new JArray(ids.Where(id => !known.Contains(id)).ToArray())
                };
                Respond(stream, "200 OK", missing.ToString());
            }
            else
            {
                Respond(stream, "404 Not Found", null);
            }
        }

        private static void Respond(Stream stream, string status, string json)
        {
            byte[] content = Encoding.UTF8.GetBytes(json ?? "");
            Write(stream, "HTTP/1.1 " + status + "\r\nContent-Type: application/json; charset=utf-8\r\nContent-Length: " + content.Length + "\r\nConnection: close\r\n\r\n");
            stream.Write(content, 0, content.Length);
            stream.Flush();
        }

        private static void Write(Stream stream, string text)
        {
            byte[] bytes = Encoding.ASCII.GetBytes(text);
            stream.Write(bytes, 0, bytes.Length);
        }

        private static string ReadHead(Stream stream)
        {
            var head = new StringBuilder();
            int b;
            while ((b = stream.ReadByte()) != -1)
            {
                head.Append((char)b);
                if (head.Length >= 4 && head[head.Length - 1] == '\n' && head.ToString(head.Length - 4, 4) == "\r\n\r\n") break;
            }
            return head.ToString().TrimEnd('\r', '\n');
        }
    }
}
