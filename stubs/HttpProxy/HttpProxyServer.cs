// Stand-in for the customer's HTTP proxy server (the proxy that ZalroNex and its callers are configured to use).
// Listens on 127.0.0.1 only. It relays each proxied request (absolute URI in the request line) to its target and the
// target's answer back; host names in HostMap (names that do not resolve here) are sent to the local address given
// there, with that address as Host. It answers 407 when RequiredUser is set and Proxy-Authorization does not carry
// "Basic user:password", and 502 when the target cannot be reached. A request made to the proxy itself (not proxied)
// gets a short 200 page.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.Net.Sockets;
using System.Text;

namespace HttpProxy
{
    public sealed class HttpProxyServer : LoopbackServer
    {
        /// <summary>Host name (any port) to "127.0.0.1:port" of the local site that stands for it.</summary>
        public ConcurrentDictionary<string, string> HostMap { get; } = new ConcurrentDictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        /// <summary>When set, requests need Proxy-Authorization: Basic base64(RequiredUser:RequiredPassword).</summary>
        public string RequiredUser { get; set; }
        public string RequiredPassword { get; set; }
        /// <summary>Request lines seen, in order (e.g. "GET http://host/ HTTP/1.1").</summary>
        public ConcurrentQueue<string> Requests { get; } = new ConcurrentQueue<string>();

        public string Address => "http://127.0.0.1:" + Port;

        public HttpProxyServer(int port = 0) : base(port)
        {
        }

        public HttpProxyServer Start()
        {
            StartListening("HttpProxy");
            return this;
        }

        protected override void Serve(TcpClient client)
        {
            using (client)
            {
                try
                {
                    client.ReceiveTimeout = client.SendTimeout = 30000;
                    var stream = client.GetStream();
                    string requestLine = ReadLine(stream);
                    if (string.IsNullOrEmpty(requestLine)) return;
                    var headers = new List<KeyValuePair<string, string>>();
                    string line;
                    while (!string.IsNullOrEmpty(line = ReadLine(stream)))
                    {
                        int colon = line.IndexOf(':');
                        if (colon > 0) headers.Add(new KeyValuePair<string, string>(line.Substring(0, colon).Trim(), line.Substring(colon + 1).Trim()));
                    }
                    Requests.Enqueue(requestLine);
                    byte[] body = ReadBody(stream, Header(headers, "Content-Length"));

                    string[] parts = requestLine.Split(' ');
                    Uri target;
                    if (parts.Length < 3 || !Uri.TryCreate(parts[1], UriKind.Absolute, out target))
                    {
                        Answer(stream, "200 OK", "", "text/plain", "HttpProxy");
                        return;
                    }

                    if (RequiredUser != null)
                    {
                        string expected = "Basic " + Convert.ToBase64String(Encoding.ASCII.GetBytes(RequiredUser + ":" + RequiredPassword));
                        if (!string.Equals(Header(headers, "Proxy-Authorization"), expected, StringComparison.Ordinal))
                        {
                            Answer(stream, "407 Proxy Authentication Required", "Proxy-Authenticate: Basic realm=\"HttpProxy\"\r\n", "text/plain", "Proxy authentication required");
                            return;
                        }
                    }

                    string endpoint;
                    string host = target.Host;
                    int port = target.Port;
                    if (HostMap.TryGetValue(target.Host, out endpoint))
                    {
                        int c = endpoint.LastIndexOf(':');
                        host = endpoint.Substring(0, c);
                        port = int.Parse(endpoint.Substring(c + 1));
                    }

                    TcpClient upstream = new TcpClient();
                    try
                    {
                        if (!upstream.ConnectAsync(host, port).Wait(10000)) throw new IOException("connect timeout");
                    }
                    catch (Exception ex)
                    {
                        upstream.Close();
                        Answer(stream, "502 Bad Gateway", "", "text/plain", "Cannot reach " + target.Authority + ": " + ex.GetBaseException().Message);
                        return;
                    }

                    using (upstream)
                    {
                        var up = upstream.GetStream();
                        var sb = new StringBuilder();
                        sb.Append(parts[0]).Append(' ').Append(target.PathAndQuery).Append(' ').Append(parts[2]).Append("\r\n");
                        foreach (var h in headers)
                        {
                            if (h.Key.StartsWith("Proxy-", StringComparison.OrdinalIgnoreCase) || h.Key.Equals("Connection", StringComparison.OrdinalIgnoreCase)) continue;
                            if (endpoint != null && h.Key.Equals("Host", StringComparison.OrdinalIgnoreCase))
                            {
                                sb.Append("Host: ").Append(endpoint).Append("\r\n");
                                continue;
                            }
                            sb.Append(h.Key).Append(": ").Append(h.Value).Append("\r\n");
                        }
                        sb.Append("Connection: close\r\n\r\n");
                        byte[] head = Encoding.ASCII.GetBytes(sb.ToString());
                        up.Write(head, 0, head.Length);
                        up.Write(body, 0, body.Length);
                        up.Flush();
                        up.CopyTo(stream);
                    }
                }
                catch (Exception)
                {
                    // The client or target went away: nothing more to relay.
                }
            }
        }

        private static string Header(List<KeyValuePair<string, string>> headers, string name)
        {
            foreach (var h in headers)
                if (h.Key.Equals(name, StringComparison.OrdinalIgnoreCase)) return h.Value;
            return null;
        }

        private static byte[] ReadBody(Stream stream, string contentLength)
        {
            int length;
            if (contentLength == null || !int.TryParse(contentLength, out length) || length <= 0) return new byte[0];
            var body = new byte[length];
            int read = 0, n;
            while (read < length && (n = stream.Read(body, read, length - read)) > 0) read += n;
            return body;
        }

        private static string ReadLine(Stream stream)
        {
            var sb = new StringBuilder();
            int b;
            while ((b = stream.ReadByte()) != -1)
            {
                if (b == '\n') break;
                if (b != '\r') sb.Append((char)b);
            }
            return b == -1 && sb.Length == 0 ? null : sb.ToString();
        }
    }
}
