/*
 * Groups the chapter, record and category database handlers behind one route, by default database,
 * for GET requests over HTTP. It matches the route with the non-exact check, then lets the base
 * class pick the child handler that accepts the request. The constructor registers a
 * LibraryDataReaderWithMemoryCache as ILibraryDataReader in this container's services, and each
 * child is constructed with this container as its provider. ClearCacheData empties that reader's
 * cache.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.Components.Host.Controllers.HttpWebRequests
{
    internal class HttpDatabaseRequestSocketHandlerContainer : HttpRequestSocketHandlerContainerBase
    {
        string[] routes = null;

        protected override bool CanHandleRequest(RequestSocketState state)
        {
            if (state == null) return false;

            if (state.HttpVerb != RequestSocketState.HttpVerbs.GET)
                return false;

            if (state.ProtocolType != RequestSocketState.ProtocolTypes.Http)
                return false;

            // Uses IsReferenceUrlInRoute rather than the exact variant. The child handlers are
            // asked only when this check passes.
            if (!HttpWebRequestUtil.IsReferenceUrlInRoute(state, this.routes))
                return false;

            return base.CanHandleRequest(state);
        }


        protected override List<IRequestSocketHandler> CreateRequestSocketHandlers()
        {
            List<IRequestSocketHandler> handlers = new List<IRequestSocketHandler>()
            {
                new HttpDatabaseChapterSocketHandler(this),
                new HttpDatabaseRecordSocketHandler(this),
                new HttpDatabaseCategorySocketHandler(this)
            };
            return handlers;
        }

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
        

        #region Constructor & Destructor

        public HttpDatabaseRequestSocketHandlerContainer(IServiceProvider parentProvider) : base(parentProvider)
        {
            this.routes = new string[] { "database" };

            // The reader is built on the parent provider but registered here, so lookups through
            // this container find it before reaching the parent.
            ILibraryDataReader reader = new LibraryDataReaderWithMemoryCache(parentProvider);
            this.services.AddService(typeof(ILibraryDataReader), reader);
        }

        ~HttpDatabaseRequestSocketHandlerContainer()
        {
            this.Dispose(false);
        }

        #endregion


        #region Initialization

        private void InitializeServices(ServiceContainer services) {}

        #endregion


        public void ClearCacheData()
        {
            // The cast gives null when the ILibraryDataReader found is some other type, and then
            // nothing is cleared.
            LibraryDataReaderWithMemoryCache reader = this.GetService<ILibraryDataReader>() as LibraryDataReaderWithMemoryCache;
            if (reader != null)
            {
                reader.ClearCacheData();
            }
        }
    }
}
