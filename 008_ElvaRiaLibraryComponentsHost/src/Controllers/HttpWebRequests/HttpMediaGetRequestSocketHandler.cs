/*
 * Serves GET requests for locally cached media files over a raw socket. CanHandle accepts a
 * request only when it is HTTP GET, its URL sits exactly under one of the configured routes, and
 * its route query equals the fixed handler route. Handle then builds a ResponseData, taken from
 * the in-memory list when CacheEnabled is true or else built from the file under
 * LocalCacheDirPath, and writes the headers and body to the sender socket. A ResponseData holds a
 * stream factory rather than an open stream, so the file is opened only while the body is sent,
 * and a cached entry reopens it on every send. LocalCacheDirPath must be set before requests
 * arrive, because the file lookup builds its path from it.
 */
namespace ElvaRia.Library.Components.Host.Controllers.HttpWebRequests
{
    using ElvaRia.Upload.Components;
    using ElvaRia.Upload.Components.Controller.Database;
    using ElvaRia.Upload.Components.Data;
    using ElvaRiaPackageUtil;
    using ElvaRiaPackageUtil.CvReader;
    using System;
    using System.ComponentModel.Design;
    using System.IO;
    using System.Net.Sockets;
    using System.Runtime.Caching;
    using System.Text;
    using System.Web.Services;

    /// <summary>
    /// This class is used to handle the MediaGet requests. It will retreive a local media file and pass it to the client.
    /// </summary>
    internal class HttpMediaGetRequestSocketHandler : IDisposable, IServiceProvider, IRequestSocketHandler
    {
        #region Constants

        /// <summary>
        /// The buffer size.
        /// </summary>
        private const int BUFFER_SIZE = 64;

        /// <summary>
        /// The cache file name pattern.
        /// </summary>
        private const string CACHE_FILE_NAME_PATTERN = @"CV_(?<checksum>[\w]+)_(?<fileType>\w+)_(?<resolution>\d+).(?<requestExtension>[\w]+)";

        /// <summary>
        /// The handler route.
        /// </summary>
        private const string HANDLER_ROUTE = "A46F45F47B37415F9D321F2D34D85642";

        #endregion Constants

        #region Field

        /// <summary>
        /// The boolean value indicating whether this instance is disposed.
        /// </summary>
        private bool disposed;

        /// <summary>
        /// The service container.
        /// </summary>
        private ServiceContainer services;

        /// <summary>
        /// The cached responses.
        /// </summary>
        private TemporaryList<ResponseData> cachedResponses;
        /// <summary>
        /// Text of the Server header, computed once in the constructor and reused in every
        /// response, including not-found ones.
        /// </summary>
        private string serverHeaderContent;
        /// <summary>
        /// Null until LocalCacheDirPath is set; after that it ends with exactly one directory
        /// separator.
        /// </summary>
        private string localCacheDirPath;
        /// <summary>
        /// Route prefixes, normalized by HttpWebRequestUtil.FormatRoutes when assigned through
        /// Routes; the constructor's default skips that formatting.
        /// </summary>
        private string[] routes;
        /// <summary>
        /// Off by default, in which case GetCachedData and CacheData do nothing and every request
        /// rebuilds its response from disk.
        /// </summary>
        private bool cacheEnabled;
        #endregion Field

        #region Method

        /// <summary>
        /// Dispose the object.
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The dispose.
        /// </summary>
        /// <param name="disposing">
        /// is disposing argument.
        /// </param>
        protected virtual void Dispose(bool disposing)
        {
            // The flag makes a second Dispose call do nothing.
            if (!this.disposed)
            {
                try
                {
                    try
                    {
                        // The empty using block only disposes the cache list; any exception it
                        // throws is swallowed so the service container below is still disposed.
                        using (this.cachedResponses) // release the cache list when on disposing.
                        {
                        }
                    }
                    catch
                    {
                    }
                }
                finally
                {
                    // Nulled even when disposal threw, so a later call cannot dispose the list
                    // again.
                    this.cachedResponses = null;
                }

                try
                {
                    this.services.Dispose();
                }
                catch
                {
                }

                // Dispose(true) and the finalizer run the same steps, because the disposing
                // argument is never consulted.
                this.disposed = true;
            }
        }

        #endregion Method

        #region IServiceProvider Members

        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                // ServiceContainer falls back to the parent provider given to the constructor for
                // services not registered here.
                return this.services.GetService(serviceType);
            }
            return null;
        }

        #endregion IServiceProvider Members



        #region IRequestSocketHandler Members

        bool IRequestSocketHandler.CanHandle(RequestSocketState state)
        {
            if (state == null)
            {
                return false;
            }

            // Only GET passes, so HEAD requests are turned away here.
            if (state.HttpVerb != RequestSocketState.HttpVerbs.GET)
            {
                return false;
            }

            if (state.ProtocolType != RequestSocketState.ProtocolTypes.Http)
            {
                return false;
            }

            // Passing the route check is not enough: the URL's route query must also name
            // HANDLER_ROUTE.
            if (!HttpWebRequestUtil.IsReferenceUrlInRouteExact(state, routes))
            {
                return false;
            }

            if (!this.IsInHandlerRoute(state))
            {
                return false;
            }

            return true;
        }

        void IRequestSocketHandler.Handle(RequestSocketState state)
        {
            // Ranged and unranged requests for the same URL get different keys, so a partial
            // response is not reused for a full one.
            string key = this.GetKey(state);
            var data = this.GetCachedData(key);

            if (data == null)
            {
                data = this.GetMediaData(state);
                // Not-found responses are stored too, but GetCachedData ignores entries without a
                // body, so they are rebuilt on the next request.
                this.CacheData(key, data);
            }

            this.SendData(state, data);
        }

        #endregion IRequestSocketHandler Members




        public string LocalCacheDirPath
        {
            get { return this.localCacheDirPath; }
            set
            {
                // Null and empty paths are rejected with ArgumentException instead of being
                // stored.
                if (string.IsNullOrEmpty(value))
                {
                    throw new ArgumentException("Local cache directory path cannot be empty.");
                }
                if (this.localCacheDirPath != value)
                {
                    // Trailing separators are trimmed and one is appended, so "D:\cache\\" and
                    // "D:\cache" both become "D:\cache\".
                    this.localCacheDirPath = value.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
                }
            }
        }

        public string[] Routes
        {
            get { return this.routes; }
            set
            {
                if (this.routes != value)
                {
                    // Reference comparison: assigning the same array instance again skips
                    // reformatting.
                    this.routes = HttpWebRequestUtil.FormatRoutes(value);
                }
            }
        }

        public bool CacheEnabled
        {
            get { return this.cacheEnabled; }
            set
            {
                if (this.cacheEnabled != value)
                {
                    this.cacheEnabled = value;
                }
            }
        }


        public HttpMediaGetRequestSocketHandler(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            // Each instance gets a new GUID as the region name of its own cache list.
            string cacheRegionName = Guid.NewGuid().ToString();
            // Entries expire after five minutes without access.
            TimeSpan slidingExpiry = new TimeSpan(0, 5, 0);
            this.cachedResponses = new TemporaryList<ResponseData>(cacheRegionName) { SlidingExpiryTime = slidingExpiry };

            this.serverHeaderContent = HttpWebRequestUtil.GetServerHeaderContent();
            // The default route bypasses FormatRoutes, which runs only when Routes is assigned.
            this.routes = new[] { "media" };
            this.cacheEnabled = false;
        }

        ~HttpMediaGetRequestSocketHandler()
        {
            this.Dispose(false);
        }

        private bool IsInHandlerRoute(RequestSocketState state)
        {
            string referenceUrl = state.ReferenceUrl;
            string routeQuery = MediaDataQuery.ParseRouteQuery(referenceUrl);
            // Exact, case-sensitive comparison with the fixed constant.
            if (routeQuery == HANDLER_ROUTE)
            {
                return true;
            }

            return false;
        }

        private string GetKey(RequestSocketState state)
        {
            string key = null;
            if (state.Ranged)
            {
                // For example, a ranged GET of /media?x for bytes 0-499 gets the key "GET:
                // /media?x 0-499".
                key = string.Format("{0}: {1} {2}-{3}", state.HttpVerb.ToString(), state.ReferenceUrl, state.RangeStart, state.RangeEnd);
            }
            else
            {
                key = string.Format("{0}: {1}", state.HttpVerb.ToString(), state.ReferenceUrl);
            }
            return key;
        }

        private ResponseData GetCachedData(string key)
        {
            if (!this.cacheEnabled)
            {
                return null;
            }

            var data = this.cachedResponses.GetItem(key);
            // Only entries that can produce a body count as hits; not-found or zero-length
            // responses fall through to a rebuild.
            if (data != null && data.streamLength > 0 && data.streamCreator != null)
            {
                return data;
            }
            return null;
        }

        private void CacheData(string key, ResponseData data)
        {
            if (!this.cacheEnabled)
            {
                return;
            }

            this.cachedResponses.SetItem(key, data);
        }

        private FileInfo GetLocalCacheFileInfo(RequestSocketState state)
        {
            string referenceUrl = state.ReferenceUrl;
            // A URL that cannot be parsed yields null, which GetMediaData answers with a not-found
            // header.
            LocalCacheFileInfo cacheFileInfo = MediaDataQuery.ParseLocalCacheFileInfo(referenceUrl);

            if (cacheFileInfo == null)
            {
                return null;
            }

            string cacheDirPath = this.localCacheDirPath;
            string checksum = cacheFileInfo.Checksum;
            DataLocations location = cacheFileInfo.Location;

            // The path is derived from the cache directory, checksum and location, not taken from
            // the URL directly.
            string filePath = FilePathFinder.GetCachedFilePath(cacheDirPath, checksum, location);
            FileInfo fileInfo = new FileInfo(filePath);

            // Missing and zero-length files are both treated as not found.
            if (fileInfo.Exists && fileInfo.Length > 0)
            {
                return fileInfo;
            }

            return null;
        }

        private string GetGetResponseHeader(RequestSocketState state, long contentLength, long bodyLength)
        {
            string referenceUrl = state.ReferenceUrl;
            string fileName = HttpWebRequestUtil.GetFileName(referenceUrl);
            string contentType = HttpWebRequestUtil.GetContentType(fileName);

            string firstLine = string.Empty;
            if (state.Ranged)
            {
                // Ranged requests get 206 and others get 200, in the request's own protocol
                // version.
                firstLine += string.Format("HTTP/{1} {2}{0}", "\r\n", state.ProtocolTypeVersion.ToString(), "206 Partial Content");
            }
            else
            {
                firstLine += string.Format("HTTP/{1} {2}{0}", "\r\n", state.ProtocolTypeVersion.ToString(), "200 OK");
            }

            string keepAlive = null;
            if (state.KeepAlive)
            {
                keepAlive = "keep-alive";
            }
            else
            {
                keepAlive = "close";
            }

            string rangeResponseHeader = null;
            if (state.Ranged)
            {
                long startPosition = 0;
                long mappedLength = 0;
                HttpWebRequestUtil.FormatRange(contentLength, state.Ranged, state.RangeStart, state.RangeEnd, out startPosition, out mappedLength);
                // FormatRange runs again on the full length to rebuild the window; a start of 100
                // and length of 200 in a 1000-byte file give "Content-Range: bytes 100-299/1000".
                rangeResponseHeader = string.Format("{1}: bytes {2}-{3}/{4}{0}", "\r\n", "Content-Range", startPosition, startPosition + mappedLength - 1, contentLength);
            }

            // Content-Length carries bodyLength, the mapped range, while Content-Range carries the
            // full length. A null rangeResponseHeader formats as empty, which drops that line for
            // unranged requests, and the block ends with a blank line.
            string headers = string.Format("{1}Server: {2}{0}Access-Control-Allow-Origin: *{0}Content-Length: {3}{0}Content-Type: {4}{0}Accept-Ranges: bytes{0}{5}Connection: {6}{0}{0}",
                                                    "\r\n",
                                                    firstLine,
                                                    this.serverHeaderContent,
                                                    bodyLength,
                                                    contentType,
                                                    rangeResponseHeader,
                                                    keepAlive);

            return headers;
        }

        private ResponseData GetMediaData(RequestSocketState state)
        {
            long streamLength = 0;
            Func<Stream> streamCreator = null;
            string headers = null;

            var localCacheFileInfo = this.GetLocalCacheFileInfo(state);
            // For a missing file, streamLength stays 0 and there is no factory, so SendData writes
            // the headers alone.
            if (localCacheFileInfo == null)
            {
                headers = HttpWebRequestUtil.GetFileNotFoundResponseHeader(state, this.serverHeaderContent);
            }
            else
            {
                long fileLength = localCacheFileInfo.Length;
                long startPosition = 0;
                long mappedLength = 0;

                // streamLength takes the mapped length, so SendData sends exactly the bytes the
                // headers announce.
                HttpWebRequestUtil.FormatRange(fileLength, state.Ranged, state.RangeStart, state.RangeEnd, out startPosition, out mappedLength);
                streamLength = mappedLength;

                headers = this.GetGetResponseHeader(state, fileLength, mappedLength);
                if (state.HttpVerb == RequestSocketState.HttpVerbs.GET)
                {
                    string sourceFilePath = localCacheFileInfo.FullName;
                    // The lambda captures the path and window, so each call opens a new
                    // CvDecryptedFileStream and wraps it in a ContentMappedStream limited to
                    // startPosition and mappedLength; SendData's using disposes it.
                    streamCreator = () =>
                    {
                        CvDecryptedFileStream decryptedFileStream = new CvDecryptedFileStream(sourceFilePath); // temp use CvDecryptedFileStream to support cached file
                        return new ContentMappedStream(decryptedFileStream, startPosition, mappedLength);
                    };
                }
            }

            return new ResponseData { headers = headers, streamLength = streamLength, streamCreator = streamCreator };
        }

        private void SendData(RequestSocketState state, ResponseData data)
        {
            Socket responseSocket = state.InitialData.Sender;
            // A body is written only when a factory exists and at least one byte is mapped.
            if (data.streamCreator != null && data.streamLength > 0)
            {
                byte[] responseHeaders = Encoding.ASCII.GetBytes(data.headers);
                // Headers go out as ASCII with SocketFlags.Partial, and the body chunks follow on
                // the same socket.
                responseSocket.Send(responseHeaders, SocketFlags.Partial);

                using (Stream stream = data.streamCreator())
                {
                    long readLength = data.streamLength;
                    byte[] buffer = new byte[BUFFER_SIZE];

                    long readOutstanding = readLength;
                    while (readOutstanding > 0)
                    {
                        int readed = 0;
                        // Each read is capped at what remains: 200 bytes are sent as three 64-byte
                        // chunks and one of 8.
                        if (readOutstanding < BUFFER_SIZE)
                        {
                            readed = stream.Read(buffer, 0, (int)readOutstanding);
                        }
                        else
                        {
                            readed = stream.Read(buffer, 0, BUFFER_SIZE);
                        }

                        // A file cut short while it is sent ends the body here, and the connection is closed.
                        if (readed <= 0)
                        {
                            break;
                        }

                        readOutstanding -= readed;
                        responseSocket.Send(buffer, 0, readed, SocketFlags.Partial);
                    }
                }
            }
            else
            {
                // Header-only responses, such as not-found, are sent in a single call.
                byte[] responseHeaders = Encoding.ASCII.GetBytes(data.headers);
                responseSocket.Send(responseHeaders);
            }
        }

        #region Inner classes

        /// <summary>
        /// Headers, body length and deferred stream source for one response; a null streamCreator
        /// means headers only.
        /// </summary>
        private class ResponseData
        {
            public string headers;
            public long streamLength;

            public Func<Stream> streamCreator;
        }

        #endregion Inner classes
    }
}
