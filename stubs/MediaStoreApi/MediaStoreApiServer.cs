// Stands in for the Media Store API that ElvaRia.License.LibraryData.MediastoreDataService calls:
//   GET <prefix>Api/1.1/Library/GetItemCodes?Library=AU-MediaStore&Format=xml
//   -> <Response><IsValid>true</IsValid><ItemCodes><ItemCode>MS0001</ItemCode>...</ItemCodes></Response>
// It answers from the catalogue it is given (library name -> item codes); an unknown library gives
// IsValid false and no item codes. Other paths answer 404.
using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Text;
using System.Threading;
using System.Xml.Linq;

namespace ElvaRia.Stubs.MediaStoreApi
{
    public sealed class MediaStoreApiServer : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();
        private readonly Dictionary<string, string[]> _catalogue;
        private readonly Thread _thread;

        /// <param name="prefix">e.g. http://127.0.0.1:8734/ (ends with a slash)</param>
        public MediaStoreApiServer(string prefix, IDictionary<string, string[]> catalogue)
        {
            Prefix = prefix.EndsWith("/") ? prefix : prefix + "/";
            _catalogue = new Dictionary<string, string[]>(catalogue, StringComparer.OrdinalIgnoreCase);
            _listener.Prefixes.Add(Prefix);
            _listener.Start();
            _thread = new Thread(Serve) { IsBackground = true, Name = "MediaStoreApi" };
            _thread.Start();
        }

        public string Prefix { get; }

        /// <summary>The request paths and queries received.</summary>
        public List<string> Requests { get; } = new List<string>();

        private void Serve()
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
                try
                {
                    Answer(context);
                }
                catch (Exception)
                {
                    // The client went away; keep serving.
                }
            }
        }

        private void Answer(HttpListenerContext context)
        {
            Uri url = context.Request.Url;
            lock (Requests)
                Requests.Add(url.PathAndQuery);

            if (!url.AbsolutePath.EndsWith("/Api/1.1/Library/GetItemCodes", StringComparison.OrdinalIgnoreCase))
            {
                context.Response.StatusCode = 404;
                context.Response.Close();
                return;
            }

            string library = context.Request.QueryString["Library"] ?? "";
            string[] itemCodes;
            bool known = _catalogue.TryGetValue(library, out itemCodes);
            var reply = new XElement("Response",
                new XElement("IsValid", known ? "true" : "false"),
                new XElement("Library", library),
                new XElement("ItemCodes", (known ? itemCodes : new string[0]).Select(c => new XElement("ItemCode", c))));

            byte[] body = Encoding.UTF8.GetBytes(reply.ToString(SaveOptions.DisableFormatting));
            context.Response.ContentType = "text/xml; charset=utf-8";
            context.Response.ContentLength64 = body.Length;
            context.Response.OutputStream.Write(body, 0, body.Length);
            context.Response.Close();
        }

        public void Dispose()
        {
            try
            {
                _listener.Stop();
                _listener.Close();
            }
            catch (Exception)
            {
            }
        }
    }
}
