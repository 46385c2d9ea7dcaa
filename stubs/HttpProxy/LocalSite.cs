// Stand-in for the remote web sites reached through the proxy (the connectivity test site, the target URL and the
// exchange servers of ZalroNex's Proxy Test form). Listens on 127.0.0.1 only and answers every request with the
// status, content type and body that the test gives it; it keeps the method and body of the last request.
using System;
using System.Net.Sockets;
using System.Text;

namespace HttpProxy
{
    public sealed class LocalSite : LoopbackServer
    {
        public string Status { get; set; } = "200 OK";
        public string ContentType { get; set; } = "text/plain";
        public string Body { get; set; } = "";
        public string LastMethod { get; private set; }
        public string LastBody { get; private set; }

        /// <summary>"127.0.0.1:port", the form HttpProxyServer.HostMap takes.</summary>
        public string Endpoint => "127.0.0.1:" + Port;

        public LocalSite Start()
        {
            StartListening("LocalSite");
            return this;
        }

        protected override void Serve(TcpClient client)
        {
            using (client)
            {
                try
                {
                    var stream = client.GetStream();
                    var head = new StringBuilder();
                    int b;
                    while (!head.ToString().EndsWith("\r\n\r\n") && (b = stream.ReadByte()) != -1) head.Append((char)b);
                    string[] lines = head.ToString().Split(new[] { "\r\n" }, StringSplitOptions.RemoveEmptyEntries);
                    if (lines.Length == 0) return;
                    int length = 0;
                    foreach (var line in lines)
                        if (line.StartsWith("Content-Length:", StringComparison.OrdinalIgnoreCase)) length = int.Parse(line.Substring(15).Trim());
                    var body = new byte[length];
                    int read = 0, n;
                    while (read < length && (n = stream.Read(body, read, length - read)) > 0) read += n;
                    LastMethod = lines[0].Split(' ')[0];
                    LastBody = Encoding.UTF8.GetString(body, 0, read);
                    Answer(stream, Status, "", ContentType, Body ?? "");
                }
                catch (Exception)
                {
                    // The client went away.
                }
            }
        }
    }
}
