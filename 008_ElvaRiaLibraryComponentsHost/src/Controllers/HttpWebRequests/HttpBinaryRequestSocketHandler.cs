/*
 * Serves files from the Files folder under BinaryDirPath for HEAD and GET requests over HTTP on
 * the exact route, by default binary. Handle builds a key from the verb, URL and range, and takes
 * a cached ResponseData when caching is on. Otherwise it builds one with GetBinaryData and stores
 * it, and then SendData writes it to the request's socket. A ResponseData holds the full header
 * text and the body length. For GET only, it also holds a factory that opens the file through
 * CvDecryptedFileStream and wraps it in ContentMappedStream for the requested range, so each send
 * opens a new stream. Missing or empty files produce a not-found header with no body.
 */
using System;
using System.Text;
using System.IO;
using System.Net.Sockets;
using System.ComponentModel.Design;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Data;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.CvReader;

namespace ElvaRia.Library.Components.Host.Controllers.HttpWebRequests
{
    internal class HttpBinaryRequestSocketHandler : IDisposable, IServiceProvider, IRequestSocketHandler
    {

        /// <summary>
        /// Body bytes are copied from the stream to the socket in chunks of this size, so a
        /// 150-byte body goes out as reads of 64, 64 and 22 bytes.
        /// </summary>
        const int BUFFER_SIZE = 64;

        const string BINARY_FILE_NAME_PATTERN = @"(?<fileId>[\d]+)(?<extension>.[\w]+)";


        #region ResponseData

        /// <summary>
        /// One prepared response: the header text, the number of body bytes to send, and a body
        /// stream factory that stays null for HEAD and not-found responses.
        /// </summary>
        class ResponseData
        {
            public string headers;
            public long streamLength;
            public Func<Stream> streamCreator = null;
        }

        #endregion


        #region IDisposable Members

        bool disposed = false;

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Runs once. The cache and the service container are each disposed in their own try, so a
        /// failure in one still lets the other be released and the object be marked disposed.
        /// </summary>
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

            if (state.HttpVerb != RequestSocketState.HttpVerbs.HEAD
                && state.HttpVerb != RequestSocketState.HttpVerbs.GET)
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

            // Every built response is stored when caching is on, but GetCachedData only returns
            // entries with a body. HEAD and not-found responses are therefore built again on each
            // request.
            ResponseData data = this.GetCachedData(key);
            if (data == null) {
                data = this.GetBinaryData(state);
                this.CacheData(key, data);
            }

            this.SendData(state, data);
        }

        #endregion

        #region Properties

        private string binaryDirPath;
        public string BinaryDirPath
        {
            get { return this.binaryDirPath; }
            set {
                if (string.IsNullOrEmpty(value))
                {
                    throw new ArgumentException("Binary directory path cannot be empty.");
                }
                if (this.binaryDirPath != value)
                {
                    // Trailing separators are trimmed and exactly one is added, so a value ending
                    // in none, one or several separators ends in exactly one. GetBinaryFileInfo
                    // appends Files\ directly to this value.
                    this.binaryDirPath = value.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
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



        TemporaryList<ResponseData> cachedResponses;
        string serverHeaderContent;



        #region Constructor & Destructor

        public HttpBinaryRequestSocketHandler(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);

            string cachedResponsesID = Guid.NewGuid().ToString();
            this.cachedResponses = new TemporaryList<ResponseData>(cachedResponsesID);

            this.serverHeaderContent = HttpWebRequestUtil.GetServerHeaderContent();

            this.routes = new string[] { "binary" };
            // Caching is off until CacheEnabled is set, so by default every request builds its
            // response again.
            this.cacheEnabled = false;
        }

        ~HttpBinaryRequestSocketHandler()
        {
            this.Dispose(false);
        }

        #endregion

        #region Cache

        private string GetKey(RequestSocketState state)
        {
            string key = null;
            // Ranged requests add the start and end to the key, so different ranges of one file
            // are cached apart, as in GET: url 0-99 and GET: url 100-199.
            if (state.Ranged) {
                key = string.Format("{0}: {1} {2}-{3}", state.HttpVerb.ToString(), state.ReferenceUrl, state.RangeStart, state.RangeEnd);
            } else {
                key = string.Format("{0}: {1}", state.HttpVerb.ToString(), state.ReferenceUrl);
            }
            return key;
        }

        private ResponseData GetCachedData(string key)
        {
            if (!this.cacheEnabled) {
                return null;
            }

            ResponseData data = this.cachedResponses.GetItem(key);

            // An entry with no body length or no stream factory counts as a miss, so only GET
            // responses for existing files are ever served from the cache.
            if (data != null
                && data.streamLength > 0L
                && data.streamCreator != null) {
                return data;
            }
            return null;
        }

        private void CacheData(string key, ResponseData data)
        {
            if (!this.cacheEnabled) {
                return;
            }
            this.cachedResponses.SetItem(key, data);
        }

        #endregion



        #region Getting data and response handling

        private FileInfo GetBinaryFileInfo(RequestSocketState state, string binaryDirPath)
        {
            string referenceUrl = state.ReferenceUrl;
            string fileName = HttpWebRequestUtil.GetFileName(referenceUrl);
            // The file name from the URL is joined under a Files\ subfolder of the binary
            // directory, giving a path such as base\Files\12.mp4.
            string filesDirPath = string.Format("{0}{1}", binaryDirPath, @"Files\");
            string filePath = string.Format("{0}{1}", filesDirPath, fileName);
            FileInfo fileInfo = new FileInfo(filePath);

            string fullFilesDirPath = Path.GetFullPath(filesDirPath);
            // The path is resolved to its full form, and null is returned when it does not start
            // with the full Files directory path. A name that resolves outside that folder
            // therefore yields a not-found response.
            if (!fileInfo.FullName.StartsWith(fullFilesDirPath, StringComparison.OrdinalIgnoreCase)) {
                return null;
            }

            // An existing but empty file is treated like a missing one.
            if (fileInfo.Exists && fileInfo.Length > 0L) {
                return fileInfo;
            }
            return null;
        }

        private string GetGetResponseHeader(RequestSocketState state, long contentLength, long bodyLength)
        {
            string referenceUrl = state.ReferenceUrl;
            // content type
            string fileName = HttpWebRequestUtil.GetFileName(referenceUrl);
            string contentType = HttpWebRequestUtil.GetContentType(fileName);
            
            string headerContent = string.Empty;
            // Response code
            if (state.Ranged) {
                headerContent += string.Format("HTTP/{1} {2}{0}", "\r\n", state.ProtocolTypeVersion.ToString(), "206 Partial Content");
            } else {
                headerContent += string.Format("HTTP/{1} {2}{0}", "\r\n", state.ProtocolTypeVersion.ToString(), "200 OK");
            }

            // Connection
            string connectionContent = null;
            if (state.KeepAlive) {
                connectionContent = "keep-alive";
            } else {
                connectionContent = "close";
            }

            // Content-Range
            string contentRangeHeader = null;
            if (state.Ranged) {
                long startPosition = 0L;
                long mappedLength = 0L;
                HttpWebRequestUtil.FormatRange(contentLength, state.Ranged, state.RangeStart, state.RangeEnd, out startPosition, out mappedLength);

                // Content-Range shows the first and last byte positions of the mapped range and
                // the full file length. With a start of 100, a mapped length of 50 and a 1000-byte
                // file, it reads bytes 100-149/1000.
                contentRangeHeader = string.Format("{1}: bytes {2}-{3}/{4}{0}", "\r\n", "Content-Range", startPosition, startPosition + mappedLength - 1L, contentLength);
            }


            // Content-Length is the body length, which for a range is the mapped length rather
            // than the file length. contentRangeHeader is null for requests without a range, and
            // string.Format writes nothing in its place.
            string responseHeader = string.Format("{1}Server: {2}{0}Access-Control-Allow-Origin: *{0}Content-Length: {3}{0}Content-Type: {4}{0}Accept-Ranges: bytes{0}{5}Connection: {6}{0}{0}",
                "\r\n", headerContent, this.serverHeaderContent, bodyLength, contentType, contentRangeHeader, connectionContent);
            return responseHeader;
        }

        private ResponseData GetBinaryData(RequestSocketState state)
        {
            string binaryDirPath = this.binaryDirPath;

            long bodyLength = 0;
            Func<Stream> creator = null;

            string headers = null;
            
            FileInfo fileInfo = this.GetBinaryFileInfo(state, binaryDirPath);
            if (fileInfo == null) {
                // 404 File Not Found
                headers = HttpWebRequestUtil.GetFileNotFoundResponseHeader(state, this.serverHeaderContent);
            } else {
                long physicalContentLength = fileInfo.Length;

                long startPosition = 0L;
                long mappedLength = 0L;
                // startPosition and mappedLength are computed once here and captured by the stream
                // factory below, so the header and the body use the same range values.
                HttpWebRequestUtil.FormatRange(physicalContentLength, state.Ranged, state.RangeStart, state.RangeEnd, out startPosition, out mappedLength);
                bodyLength = mappedLength;

                headers = this.GetGetResponseHeader(state, physicalContentLength, mappedLength);


                // data stream
                if (state.HttpVerb == RequestSocketState.HttpVerbs.GET)
                {
                    string sourceFilePath = fileInfo.FullName; // Encryption supported.


                    // The factory defers opening the file until SendData calls it. Every call
                    // opens a fresh decrypting stream and wraps it with the start position and
                    // mapped length computed above.
                    creator = new Func<Stream>(
                        () => {
                            CvDecryptedFileStream fileStream = new CvDecryptedFileStream(sourceFilePath);
                            ContentMappedStream mappedStream = new ContentMappedStream(fileStream, startPosition, mappedLength);

                            return mappedStream;
                        });
                }
            }


            ResponseData data = new ResponseData
            {
                headers = headers,
                streamLength = bodyLength,
                streamCreator = creator
            };
            return data; 
        }

        private void SendData(RequestSocketState state, ResponseData data)
        {
            Socket sender = state.InitialData.Sender;

            // A body is written only when there is a stream factory and a positive length.
            // Otherwise the header text alone is sent in one call.
            if (data.streamCreator != null && data.streamLength > 0L)
            {
                // Sender
                byte[] headersData = Encoding.ASCII.GetBytes(data.headers);
                // Headers are ASCII-encoded and sent with SocketFlags.Partial ahead of the body
                // chunks.
                sender.Send(headersData, SocketFlags.Partial);
                

                // The stream is opened once per send and disposed by the using block even if a
                // send throws.
                using (Stream stream = data.streamCreator())
                {
                    long restBytes = data.streamLength;
                    byte[] buffer = new byte[BUFFER_SIZE];

                    long restStreamBytes = restBytes;
                    while (restStreamBytes > 0L)
                    {
                        int readBytes = 0;
                        // The last read is limited to the bytes still owed, so no more than
                        // streamLength bytes are taken from the stream.
                        if (restStreamBytes < BUFFER_SIZE) {
                            readBytes = stream.Read(buffer, 0, (int)restStreamBytes);
                        } else {
                            readBytes = stream.Read(buffer, 0, BUFFER_SIZE);
                        }
                        // A file cut short while it is sent ends the body here, and the connection is closed.
                        if (readBytes <= 0) {
                            break;
                        }
                        // The count goes down by the bytes actually read, which may be fewer than
                        // were asked for.
                        restStreamBytes -= readBytes;

                        sender.Send(buffer, 0, readBytes, SocketFlags.Partial);
                    }
                }
            }
            else
            {
                // Sender
                byte[] headersData = Encoding.ASCII.GetBytes(data.headers);
                sender.Send(headersData);
            }
        }

        #endregion

    }
}
