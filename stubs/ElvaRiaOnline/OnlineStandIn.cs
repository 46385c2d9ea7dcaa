// Stand-in for the ElvaRia online servers that 006's clients call: the authorization server
// (connect/token), the domain API (v1/exchange, v1/ratings, v1/channels), the internal API
// (v2/v3 notifications, v3/master, v1/software/log-install), the webplayer API (videos/), the
// thumb API (coverImages), the online service (schoolssourl), the admin API (v1/admin/customers),
// the heartbeat API (v1/heartbeat, v1/diagnostics), the home API (v1/subtitles), 038's online
// service (SOAP Login at OnlineService.svc) and the files behind the URLs it hands out (/files/).
// One HttpListener on 127.0.0.1; every reply is computed from the request and from OnlineData.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Linq;
using System.Net;
using System.Net.Sockets;
using System.Text;
using System.Text.RegularExpressions;
using System.Threading;
using System.Xml.Linq;
using Newtonsoft.Json;
using Newtonsoft.Json.Linq;

namespace ElvaRia.Stubs.Online
{
    public class ReceivedRequest
    {
        public string Method { get; set; }
        public string Url { get; set; }
        public Dictionary<string, string> Headers { get; set; }
        public string Body { get; set; }
        public int Status { get; set; }
    }

    public class OnlineStandIn : IDisposable
    {
        private class Token
        {
            public string Subject;
            public string Scope;
            public DateTime Expires;
        }

        private readonly HttpListener _listener = new HttpListener();
        private readonly object _lock = new object();
        private readonly Dictionary<string, Token> _accessTokens = new Dictionary<string, Token>();
        private readonly Dictionary<string, Token> _refreshTokens = new Dictionary<string, Token>();
        private readonly List<ReceivedRequest> _requests = new List<ReceivedRequest>();
        private Thread _thread;
        private static OnlineStandIn _shared;

        public OnlineData Data { get; private set; }

        public int Port { get; private set; }

        /// <summary>http://127.0.0.1:port/</summary>
        public string BaseUri { get { return "http://127.0.0.1:" + Port + "/"; } }

        /// <summary>
        /// One stand-in per test run: the clients' factories read their endpoints once, so every
        /// test of the run talks to the same port. Tests give it their data through Data.
        /// </summary>
        public static OnlineStandIn Shared
        {
            get
            {
                lock (typeof(OnlineStandIn))
                {
                    if (_shared == null)
                        _shared = new OnlineStandIn(new OnlineData(), FreePort());
                    return _shared;
                }
            }
        }

        public OnlineStandIn(OnlineData data, int port)
        {
            Data = data;
            Port = port;
            _listener.Prefixes.Add(BaseUri);
            _listener.Start();
            _thread = new Thread(Listen) { IsBackground = true, Name = "ElvaRiaOnline" };
            _thread.Start();
        }

        public static int FreePort()
        {
            var l = new TcpListener(IPAddress.Loopback, 0);
            l.Start();
            var port = ((IPEndPoint)l.LocalEndpoint).Port;
            l.Stop();
            return port;
        }

        /// <summary>Requests received so far, oldest first.</summary>
        public List<ReceivedRequest> Requests
        {
            get { lock (_lock) return _requests.ToList(); }
        }

        public void ClearRequests()
        {
            lock (_lock) _requests.Clear();
        }

        /// <summary>While offline the server does not listen: connections are refused.</summary>
        public bool Offline
        {
            get { return !_listener.IsListening; }
            set
            {
                if (value == Offline)
                    return;
                if (value)
                {
                    _listener.Stop();
                    _thread.Join(5000);
                }
                else
                {
                    _listener.Start();
                    _thread = new Thread(Listen) { IsBackground = true, Name = "ElvaRiaOnline" };
                    _thread.Start();
                }
            }
        }

        /// <summary>Starts over on new data: no tokens issued, no requests logged.</summary>
        public void Reset(OnlineData data)
        {
            lock (_lock)
            {
                Data = data;
                _accessTokens.Clear();
                _refreshTokens.Clear();
                _requests.Clear();
            }
        }

        /// <summary>Makes every access token issued so far expire now; refresh tokens stay valid.</summary>
        public void ExpireAccessTokens()
        {
            lock (_lock)
                foreach (var t in _accessTokens.Values)
                    t.Expires = DateTime.UtcNow.AddSeconds(-1);
        }

        public void Dispose()
        {
            try { _listener.Stop(); _listener.Close(); } catch { }
        }

        private void Listen()
        {
            while (_listener.IsListening)
            {
                HttpListenerContext ctx;
                try { ctx = _listener.GetContext(); }
                catch { return; }
                ThreadPool.QueueUserWorkItem(_ => Handle(ctx));
            }
        }

        private void Handle(HttpListenerContext ctx)
        {
            var req = ctx.Request;
            string body;
            using (var reader = new StreamReader(req.InputStream, Encoding.UTF8))
                body = reader.ReadToEnd();
            var entry = new ReceivedRequest
            {
                Method = req.HttpMethod,
                Url = req.RawUrl,
                Headers = req.Headers.AllKeys.ToDictionary(k => k, k => req.Headers[k], StringComparer.OrdinalIgnoreCase),
                Body = body
            };
            Reply reply;
            try
            {
                lock (_lock)
                    reply = Route(req, body);
            }
            catch (Exception ex)
            {
                reply = Json(500, new JObject { ["Message"] = ex.Message });
            }
            entry.Status = reply.Status;
            lock (_lock) _requests.Add(entry);
            try
            {
                ctx.Response.StatusCode = reply.Status;
                if (reply.Location != null)
                    ctx.Response.RedirectLocation = reply.Location;
                ctx.Response.ContentType = reply.ContentType;
                var bytes = reply.Body ?? new byte[0];
                ctx.Response.ContentLength64 = bytes.Length;
                ctx.Response.OutputStream.Write(bytes, 0, bytes.Length);
                ctx.Response.Close();
            }
            catch { }
        }

        private class Reply
        {
            public int Status;
            public string ContentType = "application/json; charset=utf-8";
            public byte[] Body;
            public string Location;
        }

        private Reply Json(int status, JToken json)
        {
            return new Reply { Status = status, Body = json == null ? null : Encoding.UTF8.GetBytes(Absolute(json.DeepClone()).ToString(Formatting.None)) };
        }

        private Reply Status(int status, string message)
        {
            return Json(status, new JObject { ["Message"] = message });
        }

        /// <summary>Strings "~/x" in the data stand for this server's own address (BaseUri + "x").</summary>
        private JToken Absolute(JToken token)
        {
            if (token.Type == JTokenType.String && ((string)token).StartsWith("~/"))
                return new JValue(BaseUri + ((string)token).Substring(2));
            if (token is JContainer c)
                foreach (var child in c.Children().ToList())
                {
                    if (child is JProperty p)
                        p.Value = Absolute(p.Value);
                    else if (child is JValue v && v.Type == JTokenType.String)
                        v.Replace(Absolute(v));
                    else
                        Absolute(child);
                }
            return token;
        }

        private Reply Route(HttpListenerRequest req, string body)
        {
            var path = req.Url.AbsolutePath.Trim('/');
            var q = req.QueryString;
            var m = req.HttpMethod;
            Match match;

            if (path == "connect/token" && m == "POST")
                return TokenEndpoint(req, body);

            if (path.StartsWith("files/") && m == "GET")
                return ServeFile(path.Substring("files/".Length));

            // Domain API (bearer).
            if (path.StartsWith("v1/exchange/") || path == "v1/ratings" || path == "v1/channels")
            {
                if (!Authorized(req, null))
                    return Status(401, "Authorization has been denied for this request.");
                if (path == "v1/exchange/categories/all" && m == "GET")
                    return Json(200, Data.Categories);
                if (path == "v1/ratings" && m == "GET")
                    return Json(200, Page(Data.Ratings, q["filter"]));
                if (path == "v1/channels" && m == "GET")
                    return Json(200, Page(Data.Channels, q["filter"]));
                if (path == "v1/exchange/series" && m == "GET")
                    return Json(200, Page(Data.Series, q["filter"]));
                if (path == "v1/exchange/search/series" && m == "GET")
                {
                    var text = q["q"] ?? "";
                    var found = new JArray(Data.Series.Where(s => ((string)s["Name"] ?? "").IndexOf(text, StringComparison.OrdinalIgnoreCase) >= 0));
                    return Json(200, Page(found, q["filter"]));
                }
                if (path == "v1/exchange/series" && m == "POST")
                {
                    var series = JObject.Parse(body);
                    if (string.IsNullOrEmpty((string)series["Name"]))
                        return Status(400, "Name is required.");
                    series["Id"] = NextId(Data.Series);
                    series["DateCreated"] = DateTime.UtcNow;
                    Data.Series.Add(series);
                    return Json(200, series);
                }
            }

            // Internal API.
            if ((match = Regex.Match(path, @"^v([23])/customers/([^/]+)/notifications$")).Success && m == "GET")
            {
                long ticks;
                long.TryParse(q["ticks"], out ticks);
                var list = Data.Notifications.Where(n =>
                    string.Equals((string)n["CustomerId"], match.Groups[2].Value, StringComparison.OrdinalIgnoreCase)
                    && string.Equals((string)n["ProductName"], q["productName"], StringComparison.OrdinalIgnoreCase)
                    && (n["DateCreated"] == null || n["DateCreated"].ToObject<DateTime>().Ticks >= ticks));
                return Json(200, new JArray(list));
            }
            if (path == "v2/notifications" && m == "DELETE")
            {
                var ids = (q["ids"] ?? "").Split(new[] { ',' }, StringSplitOptions.RemoveEmptyEntries);
                var gone = Data.Notifications.Where(n => ids.Contains((string)n["Id"], StringComparer.OrdinalIgnoreCase)).ToList();
                if (gone.Count == 0)
                    return Status(404, "No notification with these ids.");
                foreach (var n in gone)
                    n.Remove();
                return Json(200, new JObject { ["Deleted"] = gone.Count });
            }
            if (path == "v2/notifications/notify" && m == "POST")
            {
                var data = JObject.Parse(body);
                var ids = data["Ids"]?.ToObject<List<string>>() ?? new List<string>();
                var hit = Data.Notifications.Where(n => ids.Contains((string)n["Id"], StringComparer.OrdinalIgnoreCase)).ToList();
                if (ids.Count == 0 || hit.Count != ids.Count)
                    return Status(404, "Unknown notification id.");
                foreach (JObject n in hit)
                {
                    n["Notified"] = data["Status"];
                    n["SendEmail"] = data["SendEmail"];
                }
                return Json(200, new JObject { ["Notified"] = hit.Count });
            }
            if (path == "v1/software/log-install" && m == "POST")
            {
                if (!KeyOk(req, "x-internal-api-auth-key"))
                    return Status(401, "Missing or wrong internal key.");
                Data.Installs.Add(JObject.Parse(body));
                return Json(200, new JObject { ["Logged"] = Data.Installs.Count });
            }
            if (path == "v3/master/exchange/videos")
            {
                if (!Authorized(req, null))
                    return Status(401, "Authorization has been denied for this request.");
                if (m == "GET")
                {
                    var video = Data.MasterVideos.FirstOrDefault(v => (string)v["TrackingCode"] == q["trackingCode"]);
                    return video == null ? Status(404, "No video with this tracking code.") : Json(200, video);
                }
                if (m == "POST")
                {
                    var video = JObject.Parse(body);
                    if (string.IsNullOrEmpty((string)video["TrackingCode"]))
                        return Status(400, "TrackingCode is required.");
                    if (Data.MasterVideos.Any(v => (string)v["TrackingCode"] == (string)video["TrackingCode"]))
                        return Status(409, "Video already on the exchange.");
                    video["Id"] = NextId(Data.MasterVideos);
                    // The exchange form names rating, series and channel by id; the master record holds them.
                    video["Rating"] = Lookup(Data.Ratings, video["Rating"]);
                    video["Series"] = Lookup(Data.Series, video["Series"]);
                    video["Channel"] = Lookup(Data.Channels, video["Channel"]);
                    Data.MasterVideos.Add(video);
                    return Json(200, video);
                }
            }
            if ((match = Regex.Match(path, @"^v3/master/exchange/legacy/(\d+)$")).Success && m == "GET")
            {
                var video = Data.MasterVideos.FirstOrDefault(v => (string)v["LegacyExchangeId"] == match.Groups[1].Value
                    && (v["CountryCode"] == null || string.Equals((string)v["CountryCode"], q["countrycode"], StringComparison.OrdinalIgnoreCase)));
                return video == null ? Status(404, "No video with this legacy id.") : Json(200, Strip(video));
            }
            if ((match = Regex.Match(path, @"^v3/master/(\d+)(/subtitles|/resources)?$")).Success && m == "GET")
            {
                var video = Data.MasterVideos.FirstOrDefault(v => (string)v["Id"] == match.Groups[1].Value);
                if (video == null)
                    return Status(404, "No master video with this id.");
                if (match.Groups[2].Value == "")
                    return Json(200, Strip(video));
                if (match.Groups[2].Value == "/resources")
                    return Json(200, video["Resources"] ?? new JArray());
                // Subtitles in the asked language (the language's neutral name matches too).
                var lang = q["language"] ?? "";
                var subtitles = ((JArray)video["Subtitles"] ?? new JArray()).Where(s => s["Language"] == null
                    || lang.StartsWith((string)s["Language"], StringComparison.OrdinalIgnoreCase));
                return Json(200, new JArray(subtitles));
            }

            // Webplayer, thumb, online and admin APIs.
            if ((match = Regex.Match(path, @"^videos/([^/]+)$")).Success && m == "GET")
            {
                if (!KeyOk(req, "x-webplayer-auth-token"))
                    return Status(401, "Missing or wrong webplayer token.");
                var video = Data.Videos.FirstOrDefault(v => (string)v["TrackingCode"] == match.Groups[1].Value);
                return video == null ? Status(404, "No video with this tracking code.") : Json(200, video);
            }
            if (path == "coverImages" && m == "GET")
            {
                string file;
                var target = q["trackingCode"] != null && Data.CoverImages.TryGetValue(q["trackingCode"], out file)
                    ? "files/" + file : "files/placeholder.jpg";
                return new Reply { Status = 302, Location = BaseUri + target };
            }
            if (path == "schoolssourl" && m == "GET")
            {
                Guid school;
                if (!Guid.TryParse(q["schoolId"], out school))
                    return Status(400, "schoolId is not a GUID.");
                var url = Data.SchoolSso.Where(p => Guid.Parse(p.Key) == school).Select(p => p.Value).FirstOrDefault();
                return Json(200, new JObject { ["HasSsoUrl"] = url != null, ["SsoUrl"] = url });
            }
            if ((match = Regex.Match(path, @"^v1/admin/customers/([^/]+)/video/([^/]+)$")).Success && m == "GET")
            {
                if (!KeyOk(req, "x-api-auth-token"))
                    return Status(401, "Missing or wrong api token.");
                var link = Data.OnlineLinks.FirstOrDefault(l => string.Equals((string)l["CustomerGuid"], match.Groups[1].Value, StringComparison.OrdinalIgnoreCase)
                    && (string)l["TrackingCode"] == match.Groups[2].Value);
                return link == null ? Status(404, "No online video for this customer and tracking code.") : Json(200, link);
            }

            // Heartbeat API (bearer with the heartbeat scope).
            if ((path == "v1/heartbeat" || path == "v1/diagnostics") && m == "POST")
            {
                if (!Authorized(req, "heartbeatapi.write"))
                    return Status(401, "Authorization has been denied for this request.");
                (path == "v1/heartbeat" ? Data.Heartbeats : Data.Diagnostics).Add(JObject.Parse(body));
                return Json(200, null);
            }

            // Home API: multipart subtitle upload.
            if (path == "v1/subtitles" && m == "POST")
            {
                if (!KeyOk(req, "x-api-auth-token"))
                    return Status(401, "Missing or wrong api token.");
                var parts = Multipart(req.ContentType, body);
                string data, file;
                if (!parts.TryGetValue("data", out data) || !parts.TryGetValue("file", out file))
                    return Status(400, "data and file parts are required.");
                var subtitle = JObject.Parse(data);
                subtitle["FileContent"] = file;
                Data.UploadedSubtitles.Add(subtitle);
                return Json(200, null);
            }

            // Online service (SOAP, 038's ElvaRiaOnlineService).
            if (path == "OnlineService.svc" && m == "POST")
                return OnlineService(body);

            return Status(404, "No route " + m + " " + path);
        }

        private static readonly XNamespace Soap = "http://schemas.xmlsoap.org/soap/envelope/";
        private static readonly XNamespace OnlineNs = "http://online.videoservice.example";
        private static readonly XNamespace PagesNs = "http://schemas.datacontract.org/2004/07/ElvaRia.Web.Online.Pages";

        /// <summary>Login(username, password) against Users: a valid pair gets a new portal token.</summary>
        private Reply OnlineService(string body)
        {
            var call = XDocument.Parse(body).Root.Element(Soap + "Body").Elements().First();
            XElement answer;
            if (call.Name == OnlineNs + "Login")
            {
                var user = (string)call.Element(OnlineNs + "username");
                string password, token = null;
                if (user != null && Data.Users.TryGetValue(user, out password) && password == (string)call.Element(OnlineNs + "password"))
                    Data.PortalTokens[token = Guid.NewGuid().ToString("N")] = user;
                answer = new XElement(OnlineNs + "LoginResponse", new XElement(OnlineNs + "LoginResult",
                    new XElement(PagesNs + "Success", token != null), token == null ? null : new XElement(PagesNs + "Token", token)));
            }
            else
                answer = new XElement(Soap + "Fault", new XElement("faultcode", "soap:Client"), new XElement("faultstring", "Unknown operation " + call.Name.LocalName));
            var envelope = new XElement(Soap + "Envelope", new XAttribute(XNamespace.Xmlns + "soap", Soap), new XElement(Soap + "Body", answer));
            return new Reply { Status = answer.Name == Soap + "Fault" ? 500 : 200, ContentType = "text/xml; charset=utf-8", Body = Encoding.UTF8.GetBytes(envelope.ToString()) };
        }

        private static JToken Strip(JToken video)
        {
            var copy = (JObject)video.DeepClone();
            copy.Remove("Subtitles");
            copy.Remove("Resources");
            return copy;
        }

        private static JToken Lookup(JArray items, JToken id)
        {
            var found = id == null || id.Type == JTokenType.Null ? null : items.FirstOrDefault(i => (string)i["Id"] == (string)id);
            return found == null ? JValue.CreateNull() : found.DeepClone();
        }

        private static ulong NextId(JArray items)
        {
            return items.Select(i => i["Id"] == null ? 0UL : (ulong)i["Id"]).DefaultIfEmpty(0UL).Max() + 1;
        }

        /// <summary>filter={page:P,limit:L} over the list, as the paging envelope.</summary>
        private static JObject Page(JArray items, string filter)
        {
            var page = int.Parse(Regex.Match(filter ?? "", @"page:(\d+)") is var p && p.Success ? p.Groups[1].Value : "1");
            var limit = int.Parse(Regex.Match(filter ?? "", @"limit:(\d+)") is var l && l.Success ? l.Groups[1].Value : "100");
            var total = items.Count;
            return new JObject
            {
                ["Data"] = new JArray(items.Skip((page - 1) * limit).Take(limit)),
                ["Pagination"] = new JObject
                {
                    ["Page"] = page,
                    ["TotalItems"] = total,
                    ["PageSize"] = limit,
                    ["TotalPages"] = (total + limit - 1) / limit
                }
            };
        }

        private bool KeyOk(HttpListenerRequest req, string header)
        {
            string[] accepted;
            return Data.ApiKeys.TryGetValue(header, out accepted) && accepted.Contains(req.Headers[header]);
        }

        /// <summary>A bearer token this server issued, not expired, and carrying the scope if one is asked.</summary>
        private bool Authorized(HttpListenerRequest req, string scope)
        {
            var header = req.Headers["Authorization"] ?? "";
            if (!header.StartsWith("Bearer "))
                return false;
            Token token;
            if (!_accessTokens.TryGetValue(header.Substring(7).Trim(), out token) || token.Expires <= DateTime.UtcNow)
                return false;
            return scope == null || (" " + token.Scope + " ").Contains(" " + scope + " ");
        }

        private Reply TokenEndpoint(HttpListenerRequest req, string body)
        {
            // Parsed here rather than with System.Web's HttpUtility: under Mono that swaps the process's
            // configuration system for the web one, and app.config sections then read as empty.
            var form = new System.Collections.Specialized.NameValueCollection();
            foreach (var pair in (body ?? "").Split(new[] { '&' }, StringSplitOptions.RemoveEmptyEntries))
            {
                var kv = pair.Split(new[] { '=' }, 2);
                form[Uri.UnescapeDataString(kv[0].Replace('+', ' '))] = kv.Length > 1 ? Uri.UnescapeDataString(kv[1].Replace('+', ' ')) : "";
            }
            // Client credentials come as HTTP Basic.
            var auth = req.Headers["Authorization"] ?? "";
            string clientId = null, secret = null;
            if (auth.StartsWith("Basic "))
            {
                var pair = Encoding.UTF8.GetString(Convert.FromBase64String(auth.Substring(6))).Split(new[] { ':' }, 2);
                clientId = pair[0];
                secret = pair.Length > 1 ? pair[1] : null;
            }
            OnlineClient client;
            if (clientId == null || !Data.Clients.TryGetValue(clientId, out client) || client.Secret != secret)
                return Json(401, new JObject { ["error"] = "invalid_client" });

            string subject;
            var scope = form["scope"] ?? "";
            var refresh = true;
            switch (form["grant_type"])
            {
                case "password":
                    string password;
                    if (form["username"] == null || !Data.Users.TryGetValue(form["username"], out password) || password != form["password"])
                        return Json(400, new JObject { ["error"] = "invalid_grant" });
                    subject = form["username"];
                    break;
                case "refresh_token":
                    Token old;
                    if (form["refresh_token"] == null || !_refreshTokens.TryGetValue(form["refresh_token"], out old))
                        return Json(400, new JObject { ["error"] = "invalid_grant" });
                    _refreshTokens.Remove(form["refresh_token"]);
                    subject = old.Subject;
                    scope = old.Scope;
                    break;
                case "authorization_code":
                    // Codes are single-use.
                    if (form["code"] == null || !Data.AuthorizationCodes.TryGetValue(form["code"], out subject) || string.IsNullOrEmpty(form["redirect_uri"]))
                        return Json(400, new JObject { ["error"] = "invalid_grant" });
                    Data.AuthorizationCodes.Remove(form["code"]);
                    scope = "read write offline_access openid";
                    break;
                case "client_credentials":
                    var allowed = (client.AllowedScopes ?? "").Split(' ');
                    if (scope.Split(new[] { ' ' }, StringSplitOptions.RemoveEmptyEntries).Any(s => !allowed.Contains(s)))
                        return Json(400, new JObject { ["error"] = "invalid_scope" });
                    subject = clientId;
                    refresh = false;
                    break;
                default:
                    return Json(400, new JObject { ["error"] = "unsupported_grant_type" });
            }

            var access = Guid.NewGuid().ToString("N");
            _accessTokens[access] = new Token { Subject = subject, Scope = scope, Expires = DateTime.UtcNow.AddSeconds(Data.TokenLifetimeSeconds) };
            var reply = new JObject
            {
                ["access_token"] = access,
                ["expires_in"] = Data.TokenLifetimeSeconds,
                ["token_type"] = "Bearer"
            };
            if (refresh && (" " + scope + " ").Contains(" offline_access "))
            {
                var refreshToken = Guid.NewGuid().ToString("N");
                _refreshTokens[refreshToken] = new Token { Subject = subject, Scope = scope };
                reply["refresh_token"] = refreshToken;
            }
            return Json(200, reply);
        }

        private Reply ServeFile(string relative)
        {
            relative = Uri.UnescapeDataString(relative);
            if (Data.FilesDirectory != null && !relative.Contains(".."))
            {
                var file = Path.Combine(Data.FilesDirectory, relative.Replace('/', Path.DirectorySeparatorChar));
                if (File.Exists(file))
                    return new Reply { Status = 200, ContentType = "application/octet-stream", Body = File.ReadAllBytes(file) };
            }
            // The cover service's own placeholder image.
            if (relative == "placeholder.jpg")
                return new Reply { Status = 200, ContentType = "image/jpeg", Body = new byte[] { 0xFF, 0xD8, 0xFF, 0xD9 } };
            return Status(404, "No file " + relative);
        }

        /// <summary>Parts of a multipart/form-data body by name (text content).</summary>
        private static Dictionary<string, string> Multipart(string contentType, string body)
        {
            var result = new Dictionary<string, string>();
            var boundary = Regex.Match(contentType ?? "", "boundary=\"?([^\";]+)\"?").Groups[1].Value;
            if (boundary == "")
                return result;
            foreach (var part in body.Split(new[] { "--" + boundary }, StringSplitOptions.None))
            {
                var split = part.IndexOf("\r\n\r\n", StringComparison.Ordinal);
                if (split < 0)
                    continue;
                var name = Regex.Match(part.Substring(0, split), "name=\"?([^\";\r\n]+)\"?");
                if (name.Success)
                    result[name.Groups[1].Value] = part.Substring(split + 4).TrimEnd('\r', '\n');
            }
            return result;
        }
    }
}
