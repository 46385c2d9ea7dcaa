/*
 * Declares the controller's state and lifetime: a ServiceContainer chained to the parent provider,
 * the report directory, the locking tokens and a temporary cache of record results. The
 * constructor wires the cache's ItemDisposing and ItemDisposed events to handlers in the other
 * part of this partial class. Dispose releases the cache first, then the services, once.
 */
using System;
using System.Collections.Generic;
using System.Runtime.Serialization.Json;
using System.ComponentModel.Design;

using ElvaRia.Library.Components;
using ElvaRia.Library.Components.Host;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;

namespace ElvaRia.Library.Components.Host.Controllers.LibraryBinaryDeletion
{
    internal partial class LibraryBinaryContentDeletionReportController : IDisposable, IServiceProvider, ILibraryContentDeletionReporter
    {
        /// <summary>
        /// Relative to BinaryDirPath; joined with it by Path.Combine whenever a report path is
        /// built.
        /// </summary>
        const string REPORT_DIR_NAME = "Temp\\ServiceIPC\\BinaryDeletion\\Report";
        const string REPORT_FILE_EXTENSION = ".json";
        
        bool disposed;
        ServiceContainer services;
        string binaryDirPath;
        /// <summary>
        /// Guards dataAccessTokens and starts at 0.
        /// </summary>
        int dataAccessToken;
        /// <summary>
        /// One token object per record id, created on first use by GetAccessToken.
        /// </summary>
        Dictionary<int, AccessToken> dataAccessTokens;
        TemporaryList<LibraryContentDeletionRecordResult> cachedRecordResults;
        	
        public void Dispose ()
        {
            Dispose (true);
            GC.SuppressFinalize (this);
        }
        
        /// <summary>
        /// Runs once. Errors from disposing the cache or the services are swallowed, and the cache
        /// field is cleared even if its Dispose throws.
        /// </summary>
        protected virtual void Dispose (bool disposing)
        {
            if (!disposed) {
                var cachedResults = cachedRecordResults;
                try {
                    if (cachedResults != null)
                        cachedResults.Dispose ();
                } catch {
                } finally {
                    cachedRecordResults = null;
                }
                try {
                    services.Dispose ();
                } catch {
                }
                disposed = true;
            }
        }
        
        object IServiceProvider.GetService (Type serviceType)
        {
            if (services != null)
                return services.GetService (serviceType);
            else
                return null;
        }
        
        public LibraryBinaryContentDeletionReportController (IServiceProvider parentProvider)
        {
            services = new ServiceContainer (parentProvider);
            dataAccessToken = 0;
            dataAccessTokens = new Dictionary<int, AccessToken> ();
            
            // A fresh GUID string is passed to the list, one per controller instance.
            var guidString = System.Guid.NewGuid ().ToString ();
            // new TimeSpan(0, 2, 0) is 0 hours, 2 minutes and 0 seconds, used as the cache's
            // sliding expiry.
            var slidingTimeout = new TimeSpan (0, 2, 0);
            cachedRecordResults = new TemporaryList<LibraryContentDeletionRecordResult> (guidString) {
                SlidingExpiryTime = slidingTimeout
            };
            cachedRecordResults.ItemDisposing += cachedRecordResults_ItemDisposing;
            cachedRecordResults.ItemDisposed += cachedRecordResults_ItemDisposed;
        }
        
        ~LibraryBinaryContentDeletionReportController ()
        {
            Dispose (false);
        }
        
        /// <summary>
        /// A class rather than a bare int, so every caller for a record gets the same object and
        /// ref accessToken.token points at one shared field.
        /// </summary>
        class AccessToken
        {
            public int token;
        }
    }
}
