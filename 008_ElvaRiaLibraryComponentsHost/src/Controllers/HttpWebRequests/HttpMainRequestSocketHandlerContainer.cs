/*
 * Supplies the host's main set of HTTP request handlers, handing the binary and cache directory
 * paths to the handlers that need them. Both paths should be set before the handler list is built,
 * because each handler receives the value held at that moment. ClearDatabaseRequestCache later
 * looks through the built handlers to reach the database container.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ElvaRia.Library.Components.Host.Controllers.HttpWebRequests;

namespace ElvaRia.Library.Components.Host.Controllers.HttpWebRequests
{
    internal class HttpMainRequestSocketHandlerContainer : HttpRequestSocketHandlerContainerBase
    {
        private string binaryDirPath;
        private string localCacheDirPath;

        /// <summary>
        /// Each handler gets this container as its parent. The path strings are assigned once,
        /// here, so changing BinaryDirPath or LocalCacheDirPath afterwards does not update handlers
        /// already created.
        /// </summary>
        protected override List<IRequestSocketHandler> CreateRequestSocketHandlers()
        {
            List<IRequestSocketHandler> socketHandlers = new List<IRequestSocketHandler>
            {
                new HttpMediaHeadRequestSocketHandler(this)
                {
                    LocalCacheDirPath = localCacheDirPath
                },
                new HttpMediaGetRequestSocketHandler(this)
                {
                    LocalCacheDirPath = localCacheDirPath
                },
                new HttpBinaryDeletionRequestSocketHandler(this),
                new HttpDatabaseRequestSocketHandlerContainer(this),
                new HttpPackageBinaryRequestSocketHandler(this)
                {
                    PackageDirPath = binaryDirPath
                },
                new HttpBinaryRequestSocketHandler(this)
                {
                    BinaryDirPath = binaryDirPath
                }
            };
            return socketHandlers;
        }

        public string BinaryDirPath
        {
            get { return binaryDirPath; }
            set
            {
                // Null or "" throws, but a whitespace-only string is accepted.
                if (string.IsNullOrEmpty(value))
                {
                    throw new ArgumentException("Binary directory path cannot be empty.");
                }
                if (binaryDirPath != value)
                {
                    // Trailing separators are collapsed to exactly one; on Windows both "C:\bin"
                    // and "C:\bin\\" are stored as "C:\bin\". Only Path.DirectorySeparatorChar is
                    // trimmed, not the alternate separator.
                    binaryDirPath = value.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
                }
            }
        }

        public string LocalCacheDirPath
        {
            get { return localCacheDirPath; }
            set
            {
                if (string.IsNullOrEmpty(value))
                {
                    throw new ArgumentException("Local cache directory path cannot be empty.");
                }
                if (localCacheDirPath != value)
                {
                    localCacheDirPath = value.TrimEnd(Path.DirectorySeparatorChar) + Path.DirectorySeparatorChar;
                }
            }
        }

        public HttpMainRequestSocketHandlerContainer(IServiceProvider parentProvider)
            : base(parentProvider)
        {

        }

        /// <summary>
        /// The finalizer calls Dispose with false, the path taken when Dispose was not called
        /// explicitly.
        /// </summary>
        ~HttpMainRequestSocketHandlerContainer()
        {
            Dispose(false);
        }

        public void ClearDatabaseRequestCache()
        {
            // Takes the first database handler container in the list; if there is none, the method
            // does nothing.
            var socketHandler = requestSocketHandlers.Value.FirstOrDefault(handler => handler is HttpDatabaseRequestSocketHandlerContainer);
            if (socketHandler != null)
            {
                var databaseSocketHandler = socketHandler as HttpDatabaseRequestSocketHandlerContainer;
                if (databaseSocketHandler != null)
                {
                    databaseSocketHandler.ClearCacheData();
                }
            }

        }
    }
}
