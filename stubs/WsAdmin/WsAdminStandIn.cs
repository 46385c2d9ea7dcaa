// Stand-in for the ElvaRia Home "wsAdmin" SOAP web service (document/literal, namespace
// http://videolibrary.example/) and for the cloud blob storage behind its upload URLs. One HttpListener on
// 127.0.0.1 serves:
//   POST /wsAdmin.asmx            the SOAP calls (account, sync bookkeeping, uploads, links);
//   PUT  /blobs/CONTAINER/ID      a whole blob, or one part (?uploadId=..&partId=.. or ?partId=..), answered with an ETag;
//   GET  /blobs/CONTAINER/ID      a committed blob;  GET /files/NAME  a file of WsAdminData.FilesDirectory (Range supported).
// Every answer is computed from the request and from WsAdminData. No account is ever validated:
// ValidateAccountForLibrary, GetCustomerInfo and GetCustomerLicenceForCentral answer with nothing.
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using System.Xml.Linq;

namespace ElvaRia.Stubs.WsAdmin
{
    public class WsAdminStandIn : IDisposable
    {
        public static readonly XNamespace Ns = "http://videolibrary.example/";
        private static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";

        private class PendingUpload
        {
            public string Container;
            public string Identifier;
            public readonly Dictionary<int, byte[]> Parts = new Dictionary<int, byte[]>();
        }

        private readonly HttpListener _listener = new HttpListener();
        private readonly Thread _thread;
        private readonly object _lock = new object();
        private readonly Dictionary<string, PendingUpload> _uploads = new Dictionary<string, PendingUpload>();

        public WsAdminData Data { get; private set; }

        public int Port { get; private set; }

        public string BaseUri { get { return "http://127.0.0.1:" + Port + "/"; } }

        /// <summary>The address of the SOAP service (the setting ElvaRia_Upload_Components_au_com_elvaria_home_wsAdmin).</summary>
        public string ServiceUrl { get { return BaseUri + "wsAdmin.asmx"; } }

        /// <summary>The SOAP operations called, in order.</summary>
        public List<string> Calls { get; } = new List<string>();

        /// <summary>A copy of the calls from index <paramref name="from"/> on.</summary>
        public string[] CallsFrom(int from)
        {
            lock (_lock)
                return Calls.Skip(from).ToArray();
        }

        /// <summary>Committed blobs by "container/identifier".</summary>
        public Dictionary<string, byte[]> Blobs { get; } = new Dictionary<string, byte[]>();

        /// <summary>The Video elements that SyncLybraryServerDbAddVideos received (and DeleteVideosById has not removed).</summary>
        public List<XElement> Videos { get; } = new List<XElement>();

        /// <summary>The Category elements that SyncLybraryServerDbUpdateCategories and MovedVideos received.</summary>
        public List<XElement> Categories { get; } = new List<XElement>();

        /// <summary>Uploaded cover images, resources and subtitles by their checksum keys (Base64 content).</summary>
        public Dictionary<string, string> Attachments { get; } = new Dictionary<string, string>();

        public WsAdminStandIn(WsAdminData data, int port)
        {
            Data = data ?? new WsAdminData();
            Port = port;
            _listener.Prefixes.Add(BaseUri);
            _listener.Start();
            _thread = new Thread(Listen) { IsBackground = true, Name = "WsAdmin stand-in" };
            _thread.Start();
        }

        public static int FreePort()
        {
            var probe = new TcpListener(IPAddress.Loopback, 0);
            probe.Start();
            int port = ((IPEndPoint)probe.LocalEndpoint).Port;
            probe.Stop();
            return port;
        }

        public void Dispose()
        {
            try { _listener.Stop(); _listener.Close(); } catch (ObjectDisposedException) { }
        }

        private void Listen()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext context;
                try { context = _listener.GetContext(); }
                catch (Exception) { return; }
                ThreadPool.QueueUserWorkItem(_ => Handle(context));
            }
        }

        private void Handle(HttpListenerContext context)
        {
            var response = context.Response;
            try
            {
                string path = context.Request.Url.AbsolutePath;
                if (path.EndsWith(".asmx", StringComparison.OrdinalIgnoreCase) && context.Request.HttpMethod == "POST")
                    HandleSoap(context);
                else if (path.StartsWith("/blobs/") && context.Request.HttpMethod == "PUT")
                    HandlePut(context);
                else if (path.StartsWith("/blobs/") || path.StartsWith("/files/"))
                    HandleGet(context);
                else
                    response.StatusCode = 404;
            }
            catch (Exception e)
            {
                try
                {
                    response.StatusCode = 500;
                    Write(response, "text/plain", Encoding.UTF8.GetBytes(e.Message));
                }
                catch (Exception) { }
            }
            finally
            {
                try { response.Close(); } catch (Exception) { }
            }
        }

        #region Storage

        private static string Md5(byte[] data)
        {
            using (var md5 = MD5.Create())
                return BitConverter.ToString(md5.ComputeHash(data)).Replace("-", string.Empty);
        }

        private static Dictionary<string, string> Query(Uri url)
        {
            var query = new Dictionary<string, string>();
            foreach (var pair in url.Query.TrimStart('?').Split(new[] { '&' }, StringSplitOptions.RemoveEmptyEntries))
            {
                int eq = pair.IndexOf('=');
                if (eq > 0)
                    query[Uri.UnescapeDataString(pair.Substring(0, eq))] = Uri.UnescapeDataString(pair.Substring(eq + 1));
            }
            return query;
        }

        private static string BlobKey(Uri url)
        {
            return Uri.UnescapeDataString(url.AbsolutePath.Substring("/blobs/".Length));
        }

        private void HandlePut(HttpListenerContext context)
        {
            byte[] body;
            using (var buffer = new MemoryStream())
            {
                context.Request.InputStream.CopyTo(buffer);
                body = buffer.ToArray();
            }
            var query = Query(context.Request.Url);
            string key = BlobKey(context.Request.Url);
            bool withETag;
            lock (_lock)
            {
                if (query.ContainsKey("partId"))
                {
                    string uploadKey = query.ContainsKey("uploadId") ? query["uploadId"] : key;
                    PendingUpload upload;
                    if (!_uploads.TryGetValue(uploadKey, out upload))
                    {
                        if (query.ContainsKey("uploadId"))
                        {
                            context.Response.StatusCode = 404;
                            return;
                        }
                        upload = _uploads[uploadKey] = new PendingUpload { Container = key.Split('/')[0], Identifier = key.Substring(key.IndexOf('/') + 1) };
                    }
                    upload.Parts[int.Parse(query["partId"])] = body;
                }
                else
                {
                    Blobs[key] = body;
                }
                withETag = Data.PutsWithoutETag <= 0;
                if (!withETag)
                    Data.PutsWithoutETag--;
            }
            context.Response.StatusCode = 201;
            if (withETag)
                context.Response.AddHeader("ETag", "\"" + Md5(body) + "\"");
        }

        private void HandleGet(HttpListenerContext context)
        {
            byte[] content = null;
            string path = context.Request.Url.AbsolutePath;
            if (path.StartsWith("/blobs/"))
            {
                lock (_lock)
                    Blobs.TryGetValue(BlobKey(context.Request.Url), out content);
            }
            else if (Data.FilesDirectory != null)
            {
                string file = Path.Combine(Data.FilesDirectory, Path.GetFileName(Uri.UnescapeDataString(path.Substring("/files/".Length))));
                if (File.Exists(file))
                    content = File.ReadAllBytes(file);
            }
            if (content == null)
            {
                context.Response.StatusCode = 404;
                return;
            }

            long from = 0, to = content.Length - 1;
            string range = context.Request.Headers["Range"];
            if (!string.IsNullOrEmpty(range) && range.StartsWith("bytes="))
            {
                var bounds = range.Substring(6).Split('-');
                from = long.Parse(bounds[0]);
                if (bounds.Length > 1 && bounds[1].Length > 0)
                    to = Math.Min(long.Parse(bounds[1]), content.Length - 1);
                context.Response.StatusCode = 206;
                context.Response.AddHeader("Content-Range", string.Format("bytes {0}-{1}/{2}", from, to, content.Length));
            }
            var part = new byte[Math.Max(0, to - from + 1)];
            Array.Copy(content, from, part, 0, part.Length);
            context.Response.ContentLength64 = part.Length;
            context.Response.ContentType = "application/octet-stream";
            if (context.Request.HttpMethod != "HEAD")
                context.Response.OutputStream.Write(part, 0, part.Length);
        }

        #endregion

        #region SOAP

        private static void Write(HttpListenerResponse response, string contentType, byte[] content)
        {
            response.ContentType = contentType;
            response.ContentLength64 = content.Length;
            response.OutputStream.Write(content, 0, content.Length);
        }

        private class SoapFault : Exception
        {
            public SoapFault(string message) : base(message) { }
        }

        private void HandleSoap(HttpListenerContext context)
        {
            XDocument request;
            using (var reader = new StreamReader(context.Request.InputStream, Encoding.UTF8))
                request = XDocument.Parse(reader.ReadToEnd());
            XElement call = request.Root.Element(Soap + "Body").Elements().First();
            string operation = call.Name.LocalName;

            lock (_lock)
            {
                Calls.Add(operation);
                if (Data.UnavailableCalls > 0)
                {
                    Data.UnavailableCalls--;
                    context.Response.StatusCode = 503;
                    Write(context.Response, "text/plain", Encoding.UTF8.GetBytes("Service Unavailable"));
                    return;
                }
            }

            XElement body;
            try
            {
                object result;
                bool hasResult;
                lock (_lock)
                    hasResult = Answer(operation, call, out result);
                body = new XElement(Ns + operation + "Response");
                if (hasResult && result != null)
                    body.Add(new XElement(Ns + operation + "Result", result));
            }
            catch (SoapFault fault)
            {
                context.Response.StatusCode = 500;
                body = new XElement(Soap + "Fault",
                    new XElement("faultcode", "soap:Server"),
                    new XElement("faultstring", fault.Message));
            }
            var envelope = new XDocument(new XDeclaration("1.0", "utf-8", null),
                new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", Soap), new XElement(Soap + "Body", body)));
            Write(context.Response, "text/xml; charset=utf-8", Encoding.UTF8.GetBytes(envelope.Declaration + envelope.ToString(SaveOptions.DisableFormatting)));
        }

        private static string Arg(XElement call, string name)
        {
            var element = call.Element(Ns + name);
            return element == null ? null : element.Value;
        }

        private void CheckUser(XElement call, string userArg, string passwordArg)
        {
            string user = Arg(call, userArg) ?? string.Empty, password;
            if (!Data.Users.TryGetValue(user, out password) || password != (Arg(call, passwordArg) ?? string.Empty))
                throw new SoapFault("Invalid account name or password.");
        }

        private static string Bool(bool value) { return value ? "true" : "false"; }

        private static object[] PutInfo(string url, bool withHeaders)
        {
            return new object[]
            {
                new XElement(Ns + "Url", url),
                new XElement(Ns + "HttpMethod", "PUT"),
                new XElement(Ns + "Headers", withHeaders
                    ? new XElement(Ns + "Header", new XElement(Ns + "Key", "x-ms-blob-type"), new XElement(Ns + "Value", "BlockBlob"))
                    : null)
            };
        }

        private string BlobUrl(string container, string identifier, string query)
        {
            return BaseUri + "blobs/" + Uri.EscapeDataString(container) + "/" + Uri.EscapeDataString(identifier) + query;
        }

        private bool Commit(string uploadKey, IList<int> partOrder)
        {
            PendingUpload upload;
            if (!_uploads.TryGetValue(uploadKey, out upload) || partOrder.Count == 0 || partOrder.Count != upload.Parts.Count)
                return false;
            using (var blob = new MemoryStream())
            {
                foreach (int partId in partOrder)
                {
                    byte[] part;
                    if (!upload.Parts.TryGetValue(partId, out part))
                        return false;
                    blob.Write(part, 0, part.Length);
                }
                Blobs[upload.Container + "/" + upload.Identifier] = blob.ToArray();
            }
            _uploads.Remove(uploadKey);
            return true;
        }

        /// <summary>The answer of one call; false for a call that returns nothing.</summary>
        private bool Answer(string operation, XElement call, out object result)
        {
            result = null;
            switch (operation)
            {
                // Account and licence queries: no account is validated here, no licence is given.
                case "ValidateAccountForLibrary":
                case "GetCustomerInfo":
                case "GetCustomerLicenceForCentral":
                    return true;
                case "SecuritySettingsForLibraryV2":
                case "SecuritySettingsForLibrary":
                case "SecuritySettingsForLibraryCache":
                    result = Bool(false);
                    return true;

                case "FullReSync_GetServerCurrentTime":
                    result = DateTime.UtcNow.ToString("o");
                    return true;

                // Sync bookkeeping.
                case "SyncLybraryServerDbAddVideos":
                    CheckUser(call, "HomeUsername", "HomePassword");
                    foreach (var video in call.Descendants(Ns + "Video"))
                    {
                        string checksum = (string)video.Element(Ns + "Checksum");
                        Videos.RemoveAll(v => (string)v.Element(Ns + "Checksum") == checksum);
                        Videos.Add(new XElement(video));
                    }
                    result = Bool(true);
                    return true;
                case "SyncLybraryServerDbDeleteVideosById":
                    CheckUser(call, "HomeUsername", "HomePassword");
                    var deleted = new HashSet<string>(call.Descendants(Ns + "guid").Select(g => g.Value));
                    Videos.RemoveAll(v => deleted.Contains((string)v.Element(Ns + "Checksum")));
                    result = Bool(true);
                    return true;
                case "SyncLybraryServerDbMovedVideos":
                case "SyncLybraryServerDbUpdateCategories":
                    CheckUser(call, "HomeUsername", "HomePassword");
                    Categories.AddRange(call.Descendants(Ns + "Category").Concat(call.Elements(Ns + "Category")).Distinct().Select(c => new XElement(c)));
                    result = Bool(true);
                    return true;
                case "FullReSync_GetSendCategoryStructureUpdate":
                case "FullReSync_DeleteVideosPriorToDate":
                    CheckUser(call, "HomeUsername", "HomePassword");
                    result = Bool(true);
                    return true;

                // Attachments.
                case "SyncLybraryServerUploadCoverImageCheck":
                    result = Bool(Attachments.ContainsKey("cover/" + Arg(call, "VideoChecksum")));
                    return true;
                case "SyncLybraryServerUploadCoverImage":
                    CheckUser(call, "HomeUsername", "HomePassword");
                    Attachments["cover/" + Arg(call, "VideoChecksum")] = Arg(call, "FileContents");
                    return false;
                case "SyncLybraryServerUploadCoverImageCheckV2":
                    CheckUser(call, "homeUserName", "homePassword");
                    result = Bool(Attachments.ContainsKey("cover/" + Arg(call, "videoChecksum") + "/" + Arg(call, "imageChecksum")));
                    return true;
                case "SyncLybraryServerUploadCoverImageV2":
                    CheckUser(call, "homeUserName", "homePassword");
                    Attachments["cover/" + Arg(call, "videoChecksum") + "/" + Arg(call, "imageChecksum")] = Arg(call, "fileContents");
                    return false;
                case "SyncLybraryServerUploadResourceCheck":
                    result = Bool(Attachments.ContainsKey("resource/" + Arg(call, "ResourceChecksum") + Arg(call, "ResourceExtension")));
                    return true;
                case "SyncLybraryServerUploadResource":
                    CheckUser(call, "HomeUsername", "HomePassword");
                    Attachments["resource/" + Arg(call, "ResourceChecksum") + Arg(call, "ResourceExtension")] = Arg(call, "FileContents");
                    return false;
                case "SyncLybraryServerUploadChapterThumbnailCheck":
                    result = Bool(Attachments.ContainsKey("thumbnail/" + Arg(call, "ChapterChecksum")));
                    return true;
                case "SyncLybraryServerUploadChapterThumbnail":
                    CheckUser(call, "HomeUsername", "HomePassword");
                    Attachments["thumbnail/" + Arg(call, "ChapterChecksum")] = Arg(call, "FileContents");
                    return false;
                case "SyncLybraryServerUploadSubtitleCheck":
                    result = Bool(Attachments.ContainsKey("subtitle/" + Arg(call, "SubtitlesChecksum")));
                    return true;
                case "SyncLybraryServerUploadSubtitle":
                    CheckUser(call, "HomeUsername", "HomePassword");
                    Attachments["subtitle/" + Arg(call, "SubtitlesChecksum")] = Arg(call, "FileContents");
                    return false;

                // Uploads.
                case "IsDataAvailableInAzure":
                    CheckUser(call, "username", "password");
                    // A chunked upload stores the blob as <container>/CV_<checksum>.<ext>.
                    string t = Arg(call, "target"), c = Arg(call, "checksum");
                    result = Bool(Blobs.ContainsKey(t + "/" + c) || Blobs.Keys.Any(k => k.StartsWith(t + "/CV_" + c + ".", StringComparison.OrdinalIgnoreCase)));
                    return true;
                case "SyncLybraryServerUploadRequestWithChapter":
                    CheckUser(call, "HomeUsername", "HomePassword");
                    return true;
                case "SyncLybraryServerVideoUploadLocation":
                    CheckUser(call, "HomeUsername", "HomePassword");
                    if (!Blobs.ContainsKey("wmv-300/" + Arg(call, "ChapterChecksum")))
                        result = PutInfo(BlobUrl("wmv-300", Arg(call, "ChapterChecksum"), string.Empty), true);
                    return true;
                case "SyncLybraryServerVideoUploadLocationToAzure":
                    CheckUser(call, "username", "password");
                    // An empty URL tells the caller that the data is there already.
                    result = PutInfo(Blobs.ContainsKey(Arg(call, "target") + "/" + Arg(call, "checksum"))
                        ? string.Empty : BlobUrl(Arg(call, "target"), Arg(call, "checksum"), string.Empty), true);
                    return true;
                case "InitiateUpload":
                    CheckUser(call, "username", "password");
                    string uploadId = Guid.NewGuid().ToString("N");
                    _uploads[uploadId] = new PendingUpload { Container = Arg(call, "containerName"), Identifier = Arg(call, "identifier") };
                    result = new object[]
                    {
                        new XElement(Ns + "UploadId", uploadId),
                        new XElement(Ns + "MinChunkSize", Data.MinChunkSize),
                        new XElement(Ns + "MaxChunkSize", Data.MaxChunkSize)
                    };
                    return true;
                case "GetPartUploadInfo":
                    CheckUser(call, "username", "password");
                    if (!_uploads.ContainsKey(Arg(call, "uploadId") ?? string.Empty))
                        throw new SoapFault("Unknown upload id.");
                    result = PutInfo(BlobUrl(Arg(call, "containerName"), Arg(call, "identifier"),
                        "?uploadId=" + Arg(call, "uploadId") + "&partId=" + Arg(call, "partId")), true);
                    return true;
                case "CompleteUpload":
                {
                    CheckUser(call, "username", "password");
                    // The parts must come numbered 1..n in order, each with the ETag its PUT returned.
                    PendingUpload upload;
                    var parts = call.Descendants(Ns + "Part").Select(p => new { Number = (int)p.Element(Ns + "PartNumber"), ETag = (string)p.Element(Ns + "ETag") }).ToList();
                    bool ordered = _uploads.TryGetValue(Arg(call, "uploadId") ?? string.Empty, out upload)
                        && parts.Select((p, i) => p.Number == i + 1 && upload.Parts.ContainsKey(p.Number) && p.ETag == Md5(upload.Parts[p.Number])).All(ok => ok);
                    result = Bool(ordered && Commit(Arg(call, "uploadId"), parts.Select(p => p.Number).ToList()));
                    return true;
                }
                case "GetPartialDataPutInfoToAzure":
                    CheckUser(call, "username", "password");
                    result = PutInfo(BlobUrl(Arg(call, "target"), Arg(call, "checksum"), "?partId=" + Arg(call, "partId")), true);
                    return true;
                case "GetPartialDataUploadInfo":
                    CheckUser(call, "username", "password");
                    result = PutInfo(BlobUrl(Arg(call, "containerName"), Arg(call, "identifier"), "?partId=" + Arg(call, "partId")), true);
                    return true;
                case "CommitPartialDataPutToAzure":
                    CheckUser(call, "username", "password");
                    result = Bool(Commit(Arg(call, "target") + "/" + Arg(call, "checksum"), call.Descendants(Ns + "int").Select(i => (int)i).ToList()));
                    return true;
                case "CommitAllPartialDataToCloud":
                    CheckUser(call, "username", "password");
                    result = Bool(Commit(Arg(call, "containerName") + "/" + Arg(call, "identifier"), call.Descendants(Ns + "int").Select(i => (int)i).ToList()));
                    return true;

                // Links to uploaded data.
                case "GetVideoLinkFromAzure":
                case "GetEmbeddedVideoLinkFromAzure":
                case "GetVideoLinkForLibrary":
                case "GetEmbeddedVideoLinkForLibrary":
                {
                    string checksum = Arg(call, "checksum") ?? Arg(call, "VideoChecksum");
                    string key = Blobs.Keys.FirstOrDefault(k => k.EndsWith("/" + checksum));
                    result = key == null ? string.Empty : BaseUri + "blobs/" + key;
                    return true;
                }

                default:
                    throw new SoapFault("The operation " + operation + " is not served by the wsAdmin stand-in.");
            }
        }

        #endregion
    }
}
