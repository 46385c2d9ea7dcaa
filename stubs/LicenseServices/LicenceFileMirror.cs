// Stands in for the HTTP servers that mirror the activation files (<server>/<key>.cvlic), read by the
// activation wizard's DownLoadFromHttpServerAction (043) from its setting LicenseHttpServers.
// As a licence server it refuses every request: no licence file is made or served, every GET
// answers 404 Not Found. The requested paths are kept.
using System;
using System.Collections.Generic;
using System.Net;
using System.Threading;

namespace ElvaRia.Stubs.LicenseServices
{
    public sealed class LicenceFileMirror : IDisposable
    {
        private readonly HttpListener _listener = new HttpListener();
        private readonly Thread _thread;

        /// <param name="prefix">e.g. http://127.0.0.1:28043/licences/ (ends with a slash)</param>
        public LicenceFileMirror(string prefix)
        {
            Prefix = prefix.EndsWith("/") ? prefix : prefix + "/";
            _listener.Prefixes.Add(Prefix);
            _listener.Start();
            _thread = new Thread(Serve) { IsBackground = true, Name = "LicenceFileMirror" };
            _thread.Start();
        }

        public string Prefix { get; }

        /// <summary>The paths requested (without the query), in order.</summary>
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
                    lock (Requests)
                        Requests.Add(context.Request.Url.AbsolutePath);
                    context.Response.StatusCode = 404;
                    context.Response.Close();
                }
                catch (Exception)
                {
                    // The client went away; keep serving.
                }
            }
        }

        public void Dispose()
        {
            try
            {
                _listener.Stop();
                _listener.Close();
            }
            catch (ObjectDisposedException)
            {
            }
        }
    }
}
