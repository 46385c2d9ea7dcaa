/*
 * Serves HEAD and GET requests that fetch one chapter out of a package file, found by file name
 * and checksum. GetPackageData parses both values from the URL and asks the repository reader for
 * matching package paths. It tries them newest first by last write time, and GetPackageChapterInfo
 * returns the chapter's position inside the first package that has it. The response then streams
 * that chapter's byte window, narrowed again by any requested range. The constructor registers a
 * DirectoryRepositoryReader and a CvCalculator in the service container. PackageDirPath must be
 * set before requests arrive, since it is what points the reader at its root directory. Responses
 * themselves are never cached, but chapter lookups are kept for the instance's lifetime in two
 * dictionaries.
 */
namespace ElvaRia.Library.Components.Host.Controllers.HttpWebRequests
{
    using ElvaRia.Upload.Components;
    using ElvaRiaPackageUtil;
    using System;
    using System.Collections.Generic;
    using System.ComponentModel.Design;
    using System.IO;
    using System.Linq;
    using System.Net.Sockets;
    using System.Security.Cryptography;
    using System.Text;

    /// <summary>
    /// This class is used to handle the PackageBinary requests from a web client. It will retreive a local resource package and 
    /// pass its chapters through the client.
    /// </summary>
    internal class HttpPackageBinaryRequestSocketHandler : IDisposable, IServiceProvider, IRequestSocketHandler
    {
        #region Constants

        /// <summary>
        /// The buffer size.
        /// </summary>
        private const int BUFFER_SIZE = 64;

        #endregion Constants

        #region Field
        /// <summary>
        /// Set once Dispose has run, so a second call does nothing.
        /// </summary>
        private bool disposed;
        /// <summary>
        /// Holds the repository reader and checksum calculator added in the constructor, and falls
        /// back to the parent provider for anything else.
        /// </summary>
        private ServiceContainer services;
        /// <summary>
        /// Text of the Server header, computed once in the constructor.
        /// </summary>
        private string serverHeaderContent;
        /// <summary>
        /// Maps an upper-case content checksum to the chapter that produced it, in whichever
        /// package was hashed last.
        /// </summary>
        private Dictionary<string/*chapter check sum*/, PackageChapterInfo> cachedPackageChapterInfos;
        /// <summary>
        /// Maps "packageFilePath|chapterNumber" to the chapter's hashed info, so each chapter of a
        /// package path is hashed at most once per instance.
        /// </summary>
        private Dictionary<string/*chapter hash "packageFilePath|ChapterNumber"*/, PackageChapterInfo> cachedPackageChapterInfos2;
        /// <summary>
        /// Null until PackageDirPath is set; after that it ends with exactly one directory
        /// separator.
        /// </summary>
        private string packageDirPath;
        /// <summary>
        /// Route prefixes, normalized by FormatRoutes only when assigned through Routes.
        /// </summary>
        private string[] routes;
        #endregion Field

        #region Method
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
                    // Exceptions from disposing the container are swallowed so the flag below is
                    // still set; the dictionaries are left as they are.
                    this.services.Dispose();
                }
                catch
                {
                }

                this.disposed = true;
            }
        }

        #endregion Method

        #region IServiceProvider Members

        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                // ServiceContainer answers from its own registrations first and then from the
                // parent provider.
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

            // Both HEAD and GET pass; a HEAD request is later sent headers only, because
            // GetPackageData builds a stream factory just for GET.
            if (state.HttpVerb != RequestSocketState.HttpVerbs.HEAD && state.HttpVerb != RequestSocketState.HttpVerbs.GET)
            {
                return false;
            }

            if (state.ProtocolType != RequestSocketState.ProtocolTypes.Http)
            {
                return false;
            }

            // Matching the route is the last check; there is no handler-route query test as in the
            // media handler.
            if (!HttpWebRequestUtil.IsReferenceUrlInRouteExact(state, this.routes))
            {
                return false;
            }

            return true;
        }

        void IRequestSocketHandler.Handle(RequestSocketState state)
        {
            // The key is built but unused in effect, since GetCachedData always returns null and
            // CacheData stores nothing.
            string key = this.GetKey(state);
            ResponseData data = this.GetCachedData(key);

            if (data == null)
            {
                data = this.GetPackageData(state);
                this.CacheData(key, data);
            }

            this.SendData(state, data);
        }

        #endregion IRequestSocketHandler Members




        public string PackageDirPath
        {
            get { return this.packageDirPath; }
            set
            {
                if (string.IsNullOrEmpty(value))
                {
                    throw new ArgumentException("Package directory path cannot be empty.");
                }
                if (this.packageDirPath != value)
                {
                    // Trailing separators are trimmed and one appended, so "D:\packages" becomes
                    // "D:\packages\".
                    this.packageDirPath = value.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;

                    // The cast assumes the IRepositoryReader service is still the
                    // DirectoryRepositoryReader from the constructor; with any other type, the
                    // setter throws InvalidCastException.
                    DirectoryRepositoryReader repositoryReader = (DirectoryRepositoryReader)this.GetService<IRepositoryReader>();
                    repositoryReader.RootDirPath = this.packageDirPath;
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



        public HttpPackageBinaryRequestSocketHandler(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);

            // The reader is given the container itself as its provider.
            DirectoryRepositoryReader repositoryReader = new DirectoryRepositoryReader(this.services);
            this.services.AddService(typeof(IRepositoryReader), repositoryReader);

            CvCalculator cvCalculator = new CvCalculator();
            this.services.AddService(typeof(CvCalculator), cvCalculator);

            this.serverHeaderContent = HttpWebRequestUtil.GetServerHeaderContent();
            // The default route bypasses FormatRoutes.
            this.routes = new[] { "binary/package" };
            this.cachedPackageChapterInfos = new Dictionary<string, PackageChapterInfo>();
            this.cachedPackageChapterInfos2 = new Dictionary<string, PackageChapterInfo>();
        }

        ~HttpPackageBinaryRequestSocketHandler()
        {
            this.Dispose(false);
        }

        private string GetKey(RequestSocketState state)
        {
            string key = null;
            if (state.Ranged)
            {
                // For example, a ranged GET of /binary/package?x for bytes 0-99 gets the key "GET:
                // /binary/package?x 0-99".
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
            // Don't cache it - file source may not existed forever.
            return null;
        }

        private void CacheData(string key, ResponseData data)
        {
            // Don't cache it - file source may not existed forever.
        }

        private string GetGetResponseHeader(RequestSocketState state, string fileName, long contentLength, long bodyLength)
        {
            string contentType = HttpWebRequestUtil.GetContentType(fileName);

            string firstLine = string.Empty;
            if (state.Ranged)
            {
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
                rangeResponseHeader = string.Format("{1}: bytes {2}-{3}/{4}{0}", "\r\n", "Content-Range", startPosition, startPosition + mappedLength - 1, contentLength);
            }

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

        private PackageChapterInfo GetPackageChapterInfo(string filePath, string checksum)
        {
            // Convert to upper checksum.
            checksum = checksum.ToUpper();

            // Lookup runs in three stages: the checksum stored in the package header, then the
            // checksum dictionary, then hashing the package's chapters one by one.
            string fileName = null;
            using (ClkPackage package = new ClkPackage())
            {
                package.ReadClk(filePath, false);

                // A header match needs no hashing, but the info it returns has no chapterChecksum
                // set and is not added to either dictionary.
                var destChapter = package.Chapters.FirstOrDefault(c => string.Compare(c.Checksum, checksum, true) == 0);
                if (destChapter != null)
                {
                    long startPosition = destChapter.Location;
                    long seekLength = destChapter.Size;
                    fileName = string.Format("{0}{1}", checksum, destChapter.Extension);

                    return new PackageChapterInfo { chapterFileName = fileName, chapterLength = seekLength, chapterStartPosition = startPosition, packageFilePath = filePath };
                }

                // This hit may come from a different package file than filePath, since the
                // dictionary is shared by every package this instance has hashed.
                if (this.cachedPackageChapterInfos.ContainsKey(checksum))
                {
                    return cachedPackageChapterInfos[checksum];
                }

                CvCalculator calculator = this.GetService<CvCalculator>();
                foreach (var chapter in package.Chapters)
                {
                    // The key ties a chapter to its package path, so the same chapter number in
                    // two packages is kept apart.
                    string chapterHash = string.Format("{0}|{1}", filePath, chapter.Number);

                    if (this.cachedPackageChapterInfos2.ContainsKey(chapterHash)) // from cache.
                    {
                        PackageChapterInfo file = this.cachedPackageChapterInfos2[chapterHash];
                        // Both sides are upper case, since checksum was upper-cased on entry and
                        // cached values are stored upper-cased, so this plain comparison is exact.
                        if (file.chapterChecksum != checksum)
                        {
                            continue;
                        }

                        return file;
                    }

                    // FileShare.ReadWrite lets the package be read while another process has it
                    // open for writing.
                    using (FileStream streamReader = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite))
                    {
                        using (ContentMappedStream mappedStreamReader = new ContentMappedStream(streamReader, chapter.Location, chapter.Size))
                        {
                            // Check sum of the resource file.
                            Guid chapterCheckSum = calculator.MD5Calc(mappedStreamReader);
                            // The hash is kept as an upper-case string so it matches the incoming
                            // checksum.
                            string chapterCheckSumString = chapterCheckSum.ToUpper();

                            // Initialize File data.
                            PackageChapterInfo fileInfo = new PackageChapterInfo { chapterChecksum = chapterCheckSumString, chapterFileName = string.Format("{0}{1}", chapterCheckSumString, chapter.Extension), chapterLength = chapter.Size, chapterStartPosition = chapter.Location, packageFilePath = filePath };
                            // Two chapters with identical content, in this package or another,
                            // share a checksum: the one hashed last is kept under it.
                            this.cachedPackageChapterInfos[chapterCheckSumString] = fileInfo;
                            // Add cannot hit a duplicate here, because this branch runs only when
                            // the key was missing above.
                            this.cachedPackageChapterInfos2.Add(chapterHash, fileInfo);

                            if (string.Compare(checksum, chapterCheckSumString, true) == 0)
                            {
                                // Chapters before the match are hashed and cached along the way;
                                // those after it are left for later requests.
                                return fileInfo;
                            }
                        }
                    }
                }
            }

            return null;
        }

        private ResponseData GetPackageData(RequestSocketState state)
        {
            string referenceUrl = state.ReferenceUrl;
            string fileName = BinaryDataQuery.ParseFileNameQuery(referenceUrl);
            string checksum = BinaryDataQuery.ParseChecksumQuery(referenceUrl);

            long streamLength = 0;
            Func<Stream> streamCreator = null;
            string headers = null;
            PackageChapterInfo packageChapter = null;

            // A null headers value means no error so far; each later stage runs only while it is
            // still null.
            if (string.IsNullOrEmpty(fileName) || string.IsNullOrEmpty(checksum))
            {
                headers = HttpWebRequestUtil.GetFileNotFoundResponseHeader(state, this.serverHeaderContent);
            }

            if (headers == null)
            {
                IRepositoryReader repositoryReader = this.GetService<IRepositoryReader>();
                // Newer packages are tried first: of two packages holding the same chapter, the
                // most recently written one is served.
                var filePaths = repositoryReader.GetUrls(fileName).Select(fp => new FileInfo(fp)).OrderByDescending(fi => fi.LastWriteTime.Ticks);

                foreach (var filePath in filePaths)
                {
                    packageChapter = this.GetPackageChapterInfo(filePath.FullName, checksum);
                    if (packageChapter != null)
                    {
                        break;
                    }
                }

                if (packageChapter == null)
                {
                    headers = HttpWebRequestUtil.GetFileNotFoundResponseHeader(state, this.serverHeaderContent);
                }
            }

            if (headers == null)
            {
                string checksumedFileName = packageChapter.chapterFileName;
                long fileLength = packageChapter.chapterLength;
                long startPosition = 0;
                long mappedLength = 0;

                // The requested range is mapped inside the chapter, not the whole package, so
                // fileLength is the chapter size.
                HttpWebRequestUtil.FormatRange(fileLength, state.Ranged, state.RangeStart, state.RangeEnd, out startPosition, out mappedLength);
                streamLength = mappedLength;

                headers = this.GetGetResponseHeader(state, checksumedFileName, fileLength, mappedLength);
                if (state.HttpVerb == RequestSocketState.HttpVerbs.GET)
                {
                    string filePath = packageChapter.packageFilePath;
                    // Two windows are stacked: the outer one selects the chapter from the package,
                    // and the inner one selects the requested range within it. A chapter at 4096
                    // of size 1000 with range start 100 and length 200 is read from package bytes
                    // 4196 to 4395.
                    streamCreator = () =>
                    {
                        FileStream streamReader = new FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                        ContentMappedStream mappedStreamReader = new ContentMappedStream(streamReader, packageChapter.chapterStartPosition, packageChapter.chapterLength);
                        return new ContentMappedStream(mappedStreamReader, startPosition, mappedLength);
                    };
                }
            }

            return new ResponseData { headers = headers, streamLength = streamLength, streamCreator = streamCreator };
        }

        private void SendData(RequestSocketState state, ResponseData data)
        {
            Socket responseSocket = state.InitialData.Sender;
            // A body is written only for GET with at least one mapped byte; HEAD and not-found
            // responses send headers alone.
            if (data.streamCreator != null && data.streamLength > 0)
            {
                byte[] responseHeaders = Encoding.ASCII.GetBytes(data.headers);
                // Headers go out as ASCII with SocketFlags.Partial, followed by the body on the
                // same socket.
                responseSocket.Send(responseHeaders, SocketFlags.Partial);

                using (Stream stream = data.streamCreator())
                {
                    long readLength = data.streamLength;
                    byte[] buffer = new byte[BUFFER_SIZE];

                    long readOutstanding = readLength;
                    while (readOutstanding > 0)
                    {
                        int readed = 0;
                        // Each read is capped at what remains: 150 bytes are sent as two 64-byte
                        // chunks and one of 22.
                        if (readOutstanding < BUFFER_SIZE)
                        {
                            readed = stream.Read(buffer, 0, (int)readOutstanding);
                        }
                        else
                        {
                            readed = stream.Read(buffer, 0, BUFFER_SIZE);
                        }

                        // A package cut short while it is sent ends the body here, and the connection is closed.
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
                // Header-only responses are sent in a single call.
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

        /// <summary>
        /// Where a chapter sits in its package and the name it is served under, built from the
        /// checksum plus the chapter's extension.
        /// </summary>
        private class PackageChapterInfo
        {
            public string packageFilePath;
            public long chapterStartPosition;
            public long chapterLength;
            public string chapterFileName;
            public string chapterChecksum;
        }

        #endregion Inner classes
    }
}
