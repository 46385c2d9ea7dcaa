/*
 * Answers GET requests over HTTP on the exact route, by default binary/delete, by reading a
 * command from the request URL and sending it to one of nine operations on the
 * ILibraryContentDeleter and ILibraryDataReader services. The base class asks CanHandleRequest
 * whether to take a request and runs ExecuteCommand, which returns an ExecutionResult. That result
 * carries a body object, its type, a success flag and whether the result may be cached. Status
 * queries return booleans, arrays or state objects, while start, stop and resetFailedStatus act on
 * the deleter and return only success. An unknown command, a start while deletion is disabled, or
 * a report without a positive record ID throws.
 */
using System;
using System.Collections.Generic;
using ElvaRia.Upload.Components;
using ElvaRia.Library.Components.Models.HttpWebRequests;

namespace ElvaRia.Library.Components.Host.Controllers.HttpWebRequests
{
    internal class HttpBinaryDeletionRequestSocketHandler : HttpRequestSocketHandlerBase
    {
        /// <summary>
        /// Routes this handler answers. The constructor sets the single default, and the Routes
        /// setter replaces it with the output of HttpWebRequestUtil.FormatRoutes.
        /// </summary>
        string[] routes = null;

        /// <summary>
        /// All three checks must pass: the verb must be GET, the protocol HTTP, and the reference
        /// URL must match one of the routes through IsReferenceUrlInRouteExact. A HEAD request is
        /// refused here.
        /// </summary>
        protected override bool CanHandleRequest(RequestSocketState state)
        {
            if (state == null) return false;

            if(state.HttpVerb != RequestSocketState.HttpVerbs.GET)
                return false;

            if(state.ProtocolType != RequestSocketState.ProtocolTypes.Http)
                return false;

            if(!HttpWebRequestUtil.IsReferenceUrlInRouteExact(state, routes))
                return false;

            return true;
        }

        /// <summary>
        /// Five seconds, handed to the base class as the sliding expiry for this handler's cached
        /// results.
        /// </summary>
        protected override TimeSpan GetCacheSlidingExpiryTime()
        {
            return new TimeSpan(0, 0, 5);
        }

        protected override ExecutionResult ExecuteCommand(RequestSocketState state)
        {
            string referenceUrl = state.ReferenceUrl;
            // The command is read from the URL query. Any value outside the cases below falls to
            // the default branch and throws ArgumentException.
            string command = LibraryContentDeletionQuery.ParseCommandQuery(referenceUrl);

            ExecutionResult result = null;
            switch(command)
            {
                case "processedRecords":
                    result = GetProcessRecordsStatus(state);
                    break;

                case "isBinaryDeletionEnabled":
                    result = GetBinaryDeletionEnableStatus(state);
                    break;

                case "isBinaryReadyToDelete":
                    result = GetRecordBinaryReadyToDeleteStatus(state);
                    break;

                case "isBinaryDeleted":
                    result = GetRecordBinaryDeletedStatus(state);
                    break;

                case "report":
                    result = GetProcessReport(state);
                    break;

                case "status":
                    result = GetProcessStatus(state);
                    break;

                case "start":
                    // Start is the one command gated on the enabled flag. Stop, status and the
                    // other queries run whether deletion is enabled or not.
                    if(!IsBinaryDeletionEnabled()) {
                        throw new InvalidOperationException("Binary deletion is disabled.");
                    }
                    result = StartProcess(state);
                    break;

                case "stop":
                    result = StopProcess(state);
                    break;

                case "resetFailedStatus":
                    result = ResetFailedStatus(state);
                    break;

                default:
                    throw new ArgumentException("Command is not recognized.");
            }
            return result;
        }

        public string[] Routes
        {
            get { return this.routes; }
            set
            {
                // The formatted routes are recomputed only when a different array reference is
                // assigned. Assigning the same array again, even after changing its items, leaves
                // the field as it is.
                if (this.routes != value)
                {
                    this.routes = HttpWebRequestUtil.FormatRoutes(value);
                }
            }
        }
        
        public HttpBinaryDeletionRequestSocketHandler(IServiceProvider parentProvider) : base(parentProvider)
        {
            this.routes = new string[] {"binary/delete"};
        }



        #region Destructor

        ~HttpBinaryDeletionRequestSocketHandler()
        {
            this.Dispose(false);
        }

        #endregion



        #region Utils

        private bool IsBinaryDeletionEnabled()
        {
            ILibraryContentDeleter deleter = this.GetService<ILibraryContentDeleter>();
            bool enabled = deleter.IsBinaryDeletionEnabled();

            return enabled;
        }

        /// <summary>
        /// True only when the record has at least one child chapter and every chapter has the
        /// UploadComplete bits set in its FileStatus. A record with no chapters, or a null chapter
        /// array, counts as not ready.
        /// </summary>
        private bool IsRecordBinaryReadyToDelete(int recordId)
        {
            ILibraryDataReader reader = this.GetService<ILibraryDataReader>();
            LibraryChapterData[] chapters = reader.GetChildChapters(recordId);
            if (chapters == null || chapters.Length <= 0)
                return false;

            foreach (LibraryChapterData chapter in chapters)
            {
                // This is a bit test rather than equality, so a status that carries UploadComplete
                // together with other flags still passes. Only a chapter missing some
                // UploadComplete bit makes the whole record fail.
                if (((int)chapter.FileStatus & (int)ChapterFileStatus.UploadComplete) != (int)ChapterFileStatus.UploadComplete)
                    return false;
            }
            return true;
        }

        private bool IsRecordBinaryDeleted(int recordId)
        {
            ILibraryDataReader reader = this.GetService<ILibraryDataReader>();
            LibraryChapterData[] chapters = reader.GetChildChapters(recordId);
            if (chapters == null || chapters.Length <= 0)
                return false;

            foreach (LibraryChapterData chapter in chapters)
            {
                // Same all-chapters bit test as the ready check, here against the Delete flag. One
                // chapter without it makes the answer false.
                if (((int)chapter.FileStatus & (int)ChapterFileStatus.Delete) != (int)ChapterFileStatus.Delete)
                    return false;
            }
            return true;
        }

        #endregion



        #region Commands

        private ExecutionResult GetBinaryDeletionEnableStatus(RequestSocketState state)
        {
            string referenceUrl = state.ReferenceUrl;

            ILibraryContentDeleter deleter = this.GetService<ILibraryContentDeleter>();
            bool enabled = deleter.IsBinaryDeletionEnabled();

            // The enabled flag is always marked cacheable, whatever its value.
            bool cacheResult = true;

            ExecutionResult result = new ExecutionResult
            {
                bodyObject = enabled,
                bodyType = typeof(bool),
                cacheResult = cacheResult,
                success = true
            };
            return result;
        }

        private ExecutionResult StartProcess(RequestSocketState state)
        {
            string referenceUrl = state.ReferenceUrl;
            // When the query yields no IDs, RecordIds stays null rather than becoming an empty
            // array, and the deletion is begun with that null list.
            List<int> parsedIds = LibraryContentDeletionQuery.ParseRecordIdsQuery(referenceUrl);
            int[] recordIds = null;
            if (parsedIds != null && parsedIds.Count > 0)
                recordIds = parsedIds.ToArray();

            LibraryContentDeletionState deletionState = new LibraryContentDeletionState
            {
                RecordIds = recordIds
            };

            ILibraryContentDeleter deleter = this.GetService<ILibraryContentDeleter>();
            deleter.BeginDeletion(deletionState);

            ExecutionResult result = new ExecutionResult
            {
                success = true
            };

            return result;
        }

        private ExecutionResult StopProcess(RequestSocketState state)
        {
            ILibraryContentDeleter deleter = this.GetService<ILibraryContentDeleter>();
            deleter.EndDeletion();

            ExecutionResult result = new ExecutionResult
            {
                success = true
            };
            return result;
        }

        private ExecutionResult GetProcessStatus(RequestSocketState state)
        {
            ILibraryContentDeleter deleter = this.GetService<ILibraryContentDeleter>();

            ExecutionResult result = null;
            
            // A null state from the deleter means no run has been started. The response is still a
            // success, carrying a message body instead of a state object.
            LibraryContentDeletionState deletionState = deleter.GetState();
            if (deletionState != null)
            {
                result = new ExecutionResult
                {
                    bodyObject = deletionState,
                    bodyType = deletionState.GetType(),
                    success = true
                };
            }
            else
            {
                result = new ExecutionResult
                {
                    bodyObject = new ResponseBody { Message = "Deletion process has not started." },
                    bodyType = typeof(ResponseBody),
                    success = true
                };
            }
            return result;
        }

        private ExecutionResult GetRecordBinaryReadyToDeleteStatus(RequestSocketState state)
        {
            string referenceUrl = state.ReferenceUrl;
            int recordId = LibraryContentDeletionQuery.ParseRecordIdQuery(referenceUrl);

            bool ready = IsRecordBinaryReadyToDelete(recordId);
            // Only a true answer is marked cacheable. A false answer is marked not to be cached.
            bool cacheResult = ready ? true : false;

            ExecutionResult result = new ExecutionResult
            {
                bodyObject = ready,
                bodyType = typeof(bool),
                cacheResult = cacheResult,
                success = true
            };
            return result;
        }

        private ExecutionResult GetRecordBinaryDeletedStatus(RequestSocketState state)
        {
            string referenceUrl = state.ReferenceUrl;
            int recordId = LibraryContentDeletionQuery.ParseRecordIdQuery(referenceUrl);

            bool ready = IsRecordBinaryDeleted(recordId);
            // Same rule as the ready check: a deleted record is cacheable, and a record not yet
            // deleted is not.
            bool cacheResult = ready ? true : false;

            ExecutionResult result = new ExecutionResult
            {
                bodyObject = ready,
                bodyType = typeof(bool),
                cacheResult = cacheResult,
                success = true
            };
            return result;
        }

        private ExecutionResult GetProcessReport(RequestSocketState state)
        {
            string referenceUrl = state.ReferenceUrl;
            int recordId = LibraryContentDeletionQuery.ParseRecordIdQuery(referenceUrl);
            // Report is the only record command that rejects a record ID of zero or below. The
            // ready and deleted checks pass such an ID straight to the chapter lookup.
            if (recordId <= 0) {
                throw new ArgumentException("No record ID was provided for report.");
            }

            ILibraryContentDeleter deleter = this.GetService<ILibraryContentDeleter>();
            LibraryContentDeletionRecordResult recordResult = deleter.GetDeletionResult(recordId);

            bool cacheResult = false;

            ExecutionResult result = new ExecutionResult
            {
                bodyObject = recordResult,
                bodyType = typeof(LibraryContentDeletionRecordResult),
                cacheResult = cacheResult,
                success = true
            };
            return result;
        }

        private ExecutionResult GetProcessRecordsStatus(RequestSocketState state)
        {
            string referenceUrl = state.ReferenceUrl;
            // The count from the query is passed to the deleter as the history size, and the
            // returned processed record IDs are marked not cacheable.
            int historySize = LibraryContentDeletionQuery.ParseCountQuery(referenceUrl);

            ILibraryContentDeleter deleter = this.GetService<ILibraryContentDeleter>();
            int[] recordIds = deleter.GetProcessedRecordIds(historySize);

            ExecutionResult result = new ExecutionResult
            {
                bodyObject = recordIds,
                bodyType = typeof(int[]),
                cacheResult = false,
                success = true
            };

            return result;
        }

        private ExecutionResult ResetFailedStatus(RequestSocketState state)
        {
            ILibraryContentDeleter deleter = this.GetService<ILibraryContentDeleter>();
            deleter.ResetFailedStatus();

            // After the failed statuses are reset, the main container's database request cache is
            // cleared, so cached database responses are built again from current data.
            HttpMainRequestSocketHandlerContainer container = this.GetService<IRequestSocketHandler>() as HttpMainRequestSocketHandlerContainer;
            container.ClearDatabaseRequestCache();


            ExecutionResult result = new ExecutionResult
            {
                success = true
            };

            return result;
        }


        #endregion
    }
}
