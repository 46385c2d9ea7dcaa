/*
 * Answers HEAD requests over HTTP on the exact route, by default media, with a header-only
 * response describing a locally cached media file. Handle looks up the prepared bytes by URL when
 * caching is on. Otherwise it builds them with GetLocalContent and stores them only when the file
 * exists, then sends them on the request's socket in one call. GetLocalContent parses a checksum
 * and a data location from the URL and has FilePathFinder build the file path under
 * LocalCacheDirPath. It then produces either a 200 header with the file's length and content type
 * or a not-found header.
 */
using System;
using System.Text;
using System.Net.Sockets;
using System.IO;
using System.ComponentModel.Design;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Data;
using ElvaRia.Upload.Components.Controller;

namespace ElvaRia.Library.Components.Host.Controllers.HttpWebRequests
{
    internal class HttpMediaHeadRequestSocketHandler : IDisposable, IServiceProvider, IRequestSocketHandler
    {

        #region ResponseContent

        /// <summary>
        /// exists is false for not-found responses, which keeps them out of the cache. data is the
        /// complete ASCII header block, ready to send.
        /// </summary>
        class ResponseContent
        {
            public bool exists;
            public byte[] data;
        }

        #endregion


        #region IDisposable Members

        bool disposed = false;

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    try
                    {
                        if (this.cachedResponses != null)
                        {
                            this.cachedResponses.Dispose();
                        }
                    }
                    catch {
                        // Do nothing.
                    }
                    finally
                    {
                        this.cachedResponses = null;
                    }

                    try
                    {
                        this.services.Dispose();
                    }
                    catch
                    {
                        // Do nothing.
                    }
                    
                }
                finally
                {
                    this.disposed = true;
                }
            }
        }

        #endregion


        #region IServiceProvider Members

        ServiceContainer services;

        object IServiceProvider.GetService(Type serviceType) {

            if (this.services != null) return this.services.GetService(serviceType);
            return null;
        }

        #endregion


        #region IRequestSocketHandler Members

        bool IRequestSocketHandler.CanHandle(RequestSocketState state)
        {
            if (state == null) return false;

            if (state.HttpVerb != RequestSocketState.HttpVerbs.HEAD)
                return false;

            if(state.ProtocolType != RequestSocketState.ProtocolTypes.Http)
                return false;

            if (!HttpWebRequestUtil.IsReferenceUrlInRouteExact(state, this.routes))
                return false;

            return true;
        }

        void IRequestSocketHandler.Handle(RequestSocketState state)
        {
            string key = this.GetKey(state);

            ResponseContent content = this.GetCachedContent(key);
            if (content == null) {
                content = this.GetLocalContent(state);
                // Not-found responses are not stored, so a file that appears later is found on the
                // next request.
                if (content.exists) this.CacheContent(key, content);
            }

            this.SendContent(state, content);
        }

        #endregion

        #region Properties

        private string localCacheDirPath;
        public string LocalCacheDirPath
        {
            get { return this.localCacheDirPath; }
            set {
                if (string.IsNullOrEmpty(value))
                {
                    throw new ArgumentException("Local cache directory path cannot be empty.");
                }
                if (this.localCacheDirPath != value)
                {
                    // Stored with exactly one trailing separator, the form FilePathFinder receives
                    // as the base directory.
                    this.localCacheDirPath = value.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
                }
            }
        }

        string[] routes;
        public string[] Routes
        {
            get { return this.routes; }
            set
            {
                if (this.routes != value)
                {
                    this.routes = HttpWebRequestUtil.FormatRoutes(value);
                }
            }
        }

        bool cacheEnabled;
        public bool CacheEnabled
        {
            get { return this.cacheEnabled; }
            set
            { 
                if(this.cacheEnabled != value)
                {
                    this.cacheEnabled = value;
                }
            }
        }

        #endregion



        TemporaryList<ResponseContent> cachedResponses;
	    string serverHeaderContent;
        

        #region Constructor & Destructor

        public HttpMediaHeadRequestSocketHandler(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);

            string cachedResponsesID = Guid.NewGuid().ToString();
            // Cached responses expire after five minutes without use, and caching itself stays off
            // until CacheEnabled is set.
            TimeSpan cacheResponsesSlidingExpiryTime = new TimeSpan(0, 5, 0);
            this.cachedResponses = new TemporaryList<ResponseContent>(cachedResponsesID)
            {
                SlidingExpiryTime = cacheResponsesSlidingExpiryTime
            };

            this.serverHeaderContent = HttpWebRequestUtil.GetServerHeaderContent();

            this.routes = new string[] { "media" };
            this.cacheEnabled = false;
        }

        ~HttpMediaHeadRequestSocketHandler()
        {
            this.Dispose(false);
        }

        #endregion

        #region Cache

        private string GetKey(RequestSocketState state)
        {
            // The URL alone is the key, since only HEAD requests reach this handler.
            return state.ReferenceUrl;
        }

        private ResponseContent GetCachedContent(string key)
        {
            if (!this.cacheEnabled) {
                return null;
            }

            ResponseContent content = this.cachedResponses.GetItem(key);
            if (content != null 
                && content.data != null) {
                return content;
            }
            return null;
        }

        private void CacheContent(string key, ResponseContent content)
        {
            if (!this.cacheEnabled) {
                return;
            }
            this.cachedResponses.SetItem(key, content);
        }

        #endregion


        #region Getting data and response handling

        private FileInfo GetLocalCacheFileInfo(RequestSocketState state) {

            string requestedUrl = state.ReferenceUrl;
            // A URL the parser cannot read gives null, which GetLocalContent turns into a
            // not-found response.
            LocalCacheFileInfo fileInfo = MediaDataQuery.ParseLocalCacheFileInfo(requestedUrl);
            if(fileInfo == null) {
                return null;
            }


            string localDirPath = this.localCacheDirPath;
            string checksum = fileInfo.Checksum;
            DataLocations location = fileInfo.Location;
            string filePath = FilePathFinder.GetCachedFilePath(localDirPath, checksum, location);

            FileInfo lastFileInfo = new FileInfo(filePath);
            // A missing or zero-length file also counts as not found.
            if (lastFileInfo.Exists && lastFileInfo.Length > 0L) {
                return lastFileInfo;
            }
            return null;
        }

        // Head response
        private string GetHeadResponseHeader(RequestSocketState state, FileInfo fileInfo)
        {
            // Content-Length is the file's full length, and no range is applied in this response.
            long contentLength = fileInfo.Length;

            // content type
            string contentType = HttpWebRequestUtil.GetContentType(fileInfo.Name);
            
            // Response code
            string responseCode = "200 OK";

            // Connection
            string connectionContent = null;
            if (state.KeepAlive) {
                connectionContent = "keep-alive";
            } else {
                connectionContent = "close";
            }


            string responseHeader = string.Format("HTTP/{1} {2}{0}Server: {3}{0}Access-Control-Allow-Origin: *{0}Content-Length: {4}{0}Content-Type: {5}{0}Accept-Ranges: bytes{0}Connection: {6}{0}{0}",
                "\r\n", state.ProtocolTypeVersion.ToString(), responseCode, this.serverHeaderContent, contentLength, contentType, connectionContent);
            return responseHeader;
        }
        
        // Getter
        private ResponseContent GetLocalContent(RequestSocketState state)
        {
            string headers = null;

            bool exists = false;
            FileInfo fileInfo = this.GetLocalCacheFileInfo(state);
            if (fileInfo == null) {
                // 404 File Not Found
                headers = HttpWebRequestUtil.GetFileNotFoundResponseHeader(state, this.serverHeaderContent);
                exists = false;
            } else {
                headers = this.GetHeadResponseHeader(state, fileInfo);
                exists = true;
            }


            // make byte array
            byte[] bytes = Encoding.ASCII.GetBytes(headers);
            

            ResponseContent content = new ResponseContent
            {
                data = bytes,
                exists = exists,
            };
            return content; 
        }

        // Sender
        private void SendContent(RequestSocketState state, ResponseContent content)
        {
            Socket sender = state.InitialData.Sender;

            // The whole prepared header block goes out in one Send, with no body.
            sender.Send(content.data);
        }

        #endregion

    }
}
