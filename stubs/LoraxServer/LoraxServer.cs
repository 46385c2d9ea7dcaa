// Stand-in for the LORAX learning-object server (proxy) that 045's Learning Objects Manager connects to.
// Listens on 127.0.0.1 only and serves the learning objects (IMS content packages, <id>.zip) of a folder:
//   GET /summary.asp  the object list: an <ObjectList> of <ObjectElement>s (LORAXTitle, LoraxIdentifier,
//                     LORAXVersionID, LORAXVersionDate, LORAXLocation, LORAXMetaData, FileSize), one per zip
//                     that holds an imsmanifest.xml, titled by the manifest's LOM title;
//   GET /<id>.xml     the imsmanifest.xml of <id>.zip;
//   GET /<id>.zip     the package itself.
// Clients whose address is not in AllowedAddresses get 403 Forbidden (the real server admits listed IP
// addresses); anything else not found gets 404.
using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Threading;
using System.Xml;

namespace LoraxServer
{
    public sealed class LoraxServer : IDisposable
    {
        private readonly TcpListener listener;
        private volatile bool running;

        public LoraxServer(string zipFolder, int port = 0)
        {
            ZipFolder = zipFolder;
            listener = new TcpListener(IPAddress.Loopback, port);
        }

        /// <summary>The folder whose *.zip files are the learning objects served.</summary>
        public string ZipFolder { get; }
        /// <summary>Client addresses that are let in; the others get 403 Forbidden.</summary>
        public ConcurrentDictionary<string, bool> AllowedAddresses { get; } = new ConcurrentDictionary<string, bool>(new[] { new KeyValuePair<string, bool>("127.0.0.1", true) });
        /// <summary>Paths requested, in order.</summary>
        public ConcurrentQueue<string> Requests { get; } = new ConcurrentQueue<string>();

        public int Port => ((IPEndPoint)listener.LocalEndpoint).Port;
        /// <summary>"127.0.0.1:port", the server address the manager takes.</summary>
        public string Address => "127.0.0.1:" + Port;

        public LoraxServer Start()
        {
            listener.Start();
            running = true;
            new Thread(AcceptLoop) { IsBackground = true, Name = "LoraxServer" }.Start();
            return this;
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
                    NetworkStream stream = client.GetStream();
                    string requestLine = ReadLine(stream);
                    while (ReadLine(stream).Length > 0) { }
                    string path = Uri.UnescapeDataString((requestLine.Split(' ').Skip(1).FirstOrDefault() ?? "/").Split('?')[0]).TrimStart('/');
                    Requests.Enqueue(path);
                    string remote = ((IPEndPoint)client.Client.RemoteEndPoint).Address.ToString();
                    if (!AllowedAddresses.ContainsKey(remote))
                        Answer(stream, "403 Forbidden", "text/plain", Encoding.ASCII.GetBytes("Forbidden"));
                    else
                        Answer(stream, path);
                }
                catch (IOException) { }
            }
        }

        private void Answer(Stream stream, string path)
        {
            if (string.Equals(path, "summary.asp", StringComparison.OrdinalIgnoreCase))
            {
                Answer(stream, "200 OK", "text/xml", Summary());
                return;
            }
            string id = Path.GetFileNameWithoutExtension(path);
            string zip = Path.Combine(ZipFolder, id + ".zip");
            byte[] body = null;
            if (id.Length > 0 && id.IndexOfAny(Path.GetInvalidFileNameChars()) < 0 && File.Exists(zip))
            {
                if (path.EndsWith(".zip", StringComparison.OrdinalIgnoreCase))
                    body = File.ReadAllBytes(zip);
                else if (path.EndsWith(".xml", StringComparison.OrdinalIgnoreCase))
                    body = Manifest(zip);
            }
            if (body == null)
                Answer(stream, "404 Not Found", "text/plain", Encoding.ASCII.GetBytes("Not Found"));
            else
                Answer(stream, "200 OK", path.EndsWith(".zip", StringComparison.OrdinalIgnoreCase) ? "application/zip" : "text/xml", body);
        }

        /// <summary>The object list of the zips that hold a manifest, by file name.</summary>
        private byte[] Summary()
        {
            var doc = new XmlDocument();
            doc.AppendChild(doc.CreateXmlDeclaration("1.0", "utf-8", null));
            XmlElement list = doc.CreateElement("ObjectList");
            doc.AppendChild(list);
            foreach (string zip in Directory.GetFiles(ZipFolder, "*.zip").OrderBy(f => f, StringComparer.Ordinal))
            {
                byte[] manifest = Manifest(zip);
                if (manifest == null)
                    continue;
                var lom = new XmlDocument { XmlResolver = null };
                lom.Load(new MemoryStream(manifest));
                XmlElement item = doc.CreateElement("ObjectElement");
                list.AppendChild(item);
                foreach (var field in new[]
                {
                    new[] { "LORAXTitle", Lom(lom, "general", "title") },
                    new[] { "LoraxIdentifier", Path.GetFileNameWithoutExtension(zip) },
                    new[] { "LORAXVersionID", Lom(lom, "lifecycle", "version") },
                    new[] { "LORAXVersionDate", "" },
                    new[] { "LORAXLocation", "" },
                    new[] { "LORAXMetaData", "" },
                    new[] { "FileSize", new FileInfo(zip).Length.ToString() },
                })
                {
                    XmlElement e = doc.CreateElement(field[0]);
                    e.InnerText = field[1];
                    item.AppendChild(e);
                }
            }
            var output = new MemoryStream();
            using (XmlWriter writer = XmlWriter.Create(output, new XmlWriterSettings { Encoding = new UTF8Encoding(false) }))
                doc.Save(writer);
            return output.ToArray();
        }

        private static string Lom(XmlDocument doc, string section, string element)
        {
            XmlNode node = doc.SelectSingleNode("//*[local-name()='lom']/*[local-name()='" + section + "']/*[local-name()='" + element + "']");
            return node == null ? "" : node.InnerText.Trim();
        }

        /// <summary>The zip's imsmanifest.xml, or null when it has none or is not a zip.</summary>
        private static byte[] Manifest(string zip)
        {
            try
            {
                using (ZipArchive archive = ZipFile.OpenRead(zip))
                {
                    ZipArchiveEntry entry = archive.Entries.FirstOrDefault(e => e.FullName.EndsWith("imsmanifest.xml", StringComparison.Ordinal));
                    if (entry == null)
                        return null;
                    using (Stream input = entry.Open())
                    {
                        var output = new MemoryStream();
                        input.CopyTo(output);
                        return output.ToArray();
                    }
                }
            }
            catch (InvalidDataException)
            {
                return null;
            }
        }

        private static void Answer(Stream stream, string status, string contentType, byte[] body)
        {
            byte[] head = Encoding.ASCII.GetBytes("HTTP/1.1 " + status + "\r\nContent-Type: " + contentType + "\r\nContent-Length: " + body.Length + "\r\nConnection: close\r\n\r\n");
            stream.Write(head, 0, head.Length);
            stream.Write(body, 0, body.Length);
            stream.Flush();
        }

        private static string ReadLine(Stream stream)
        {
            var line = new StringBuilder();
            int b;
            while ((b = stream.ReadByte()) >= 0 && b != '\n')
                if (b != '\r')
                    line.Append((char)b);
            return line.ToString();
        }
    }

    public static class Program
    {
        /// <summary>LoraxServer.exe zipFolder [port] [allowed address ...]: serves until Enter is pressed or the process is ended.</summary>
        public static int Main(string[] args)
        {
            if (args.Length < 1 || !Directory.Exists(args[0]))
            {
                Console.Error.WriteLine("usage: LoraxServer.exe zipFolder [port] [allowed address ...]");
                return 1;
            }
            using (var server = new LoraxServer(args[0], args.Length > 1 ? int.Parse(args[1]) : 0))
            {
                foreach (string address in args.Skip(2))
                    server.AllowedAddresses[address] = true;
                server.Start();
                Console.WriteLine("LORAX stand-in serving " + server.ZipFolder + " at " + server.Address);
                if (Console.In.ReadLine() == null)
                    Thread.Sleep(Timeout.Infinite);
            }
            return 0;
        }
    }
}
