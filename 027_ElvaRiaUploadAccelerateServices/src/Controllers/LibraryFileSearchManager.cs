/*
 * Hands repository files to an online consumer one at a time, taking them from a list that
 * background passes over an IFileSearcher fill. The IFileSearcher comes from a service container
 * chained to the parent provider. The constructor queues the first pass on the thread pool, and
 * each pass appends every file it enumerates to a shared list. GetNextFile checks free space and
 * then removes files from the front of that list. When the list is empty and the search is not yet
 * complete, or ReIndexInterval has passed, another pass is queued. Two integer flags swapped with
 * Interlocked allow only one pass at a time and guard the list between the pass and readers.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Threading;

using ElvaRia.Data.Local;
using ElvaRia.Upload.Accelerate.Services.Extensions;
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Accelerate.Services.Controllers
{
    internal class LibraryFileSearchManager : IDisposable, IServiceProvider, IOnlineFileSearcher
    {
        private bool  disposed;
        private ServiceContainer services;
        
        private List<RepositoryFileInfo> repositoryFileList;
        /// <summary>
        /// 0 means the list is free and 1 means it is held; the list methods take it with
        /// CompareExchange and release it with Exchange in their finally blocks.
        /// </summary>
        private int listAccessLock;

        /// <summary>
        /// Holds 1 while a pass is enumerating; a pass started meanwhile returns at once, so
        /// overlapping requests are dropped rather than queued.
        /// </summary>
        private int running;

        private bool searchCompleted;

        /// <summary>
        /// UTC time of the last pass that finished without throwing; IsTimeToReindex reads it only
        /// once searchCompleted is true.
        /// </summary>
        private DateTime lastFinishTime;

        /// <summary>
        /// Built once in the constructor with the container's FileSearchProgress and reused by
        /// every pass.
        /// </summary>
        private FileSearchPara searchPara;

        /// <summary>
        /// Becomes true only when the first FreeUpSpace still leaves too little space; after that,
        /// low space throws without another free-up attempt.
        /// </summary>
        private bool initialFreeUpPerformed;

        /// <summary>
        /// The constructor's pass uses Reindexing false, and passes started from
        /// GetNextRepositoryFile use true.
        /// </summary>
        private class EnqueueParameters
        {
            public bool Reindexing { get; set; }
        }

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Disposes the container on the first call, whether it comes from Dispose or the
        /// finalizer, ignoring any exception; later calls do nothing.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    this.services.Dispose();
                }
                catch
                { }
                this.disposed = true;
            }
        }

        /// <summary>
        /// Forwards to the container, which falls back to the parent provider for service types not
        /// added to it.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }
            else
            {
                return null;
            }
        }

		/// <summary>
		/// The container is created before the FileSearchProgress lookup, and the first pass is
		/// queued last, after every field the worker reads has been set.
		/// </summary>
		public LibraryFileSearchManager(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);

            this.repositoryFileList = new List<RepositoryFileInfo>();
            this.listAccessLock = 0;
            this.running = 0;

            this.searchCompleted = false;
            this.initialFreeUpPerformed = false;

            var progressInfo = this.GetService<FileSearchProgress>();
            this.searchPara = new FileSearchPara() { ProgressInfo = progressInfo };

            var para = new EnqueueParameters() { Reindexing = false };
            this.StartEnqueuingFiles(para);
        }

        ~LibraryFileSearchManager()
        {
            Dispose(false);
        }

        private void StartEnqueuingFiles(EnqueueParameters para)
        {
            // Passes run on a pool thread, so callers never wait for enumeration; failures are
            // caught inside EnqueueRepositoryFiles.
            ThreadPool.QueueUserWorkItem((state) =>
            {
                this.EnqueueRepositoryFiles(para);
            });
        }

        /// <summary>
        /// Example: searchCompleted true, ReIndexInterval one hour, empty list, last pass 61
        /// minutes ago: returns null and queues a pass; at 30 minutes it returns null and queues
        /// nothing.
        /// </summary>
        private RepositoryFileInfo GetNextRepositoryFile()
        {
            RepositoryFileInfo nextRepositoryFile = null;
            bool fileAvailable = false;

            nextRepositoryFile = this.GetItemFromRepositoryFileList();
            if (nextRepositoryFile != null)
            {
                fileAvailable = true;
            }

            // An empty queue before the search completes, or once the reindex interval has passed,
            // starts a new pass in the background. This
            // call still returns null, so the caller gets no file this time.
            if (!fileAvailable && (!this.searchCompleted || this.IsTimeToReindex()))
            {
                var para = new EnqueueParameters() { Reindexing = true };
                this.StartEnqueuingFiles(para);
            }

            return nextRepositoryFile;
        }


        private void EnqueueRepositoryFiles(EnqueueParameters para)
        {
            // Atomically moves running from 0 to 1; any concurrent caller sees 1 and leaves.
            bool retrieveLock = Interlocked.CompareExchange(ref this.running, 1, 0) == 0;

            if (!retrieveLock)
            {
                return;
            }

            try
            {
                var fileSearcher = this.GetService<IFileSearcher>();
                var            fileEnumerable = fileSearcher.GetFiles(this.searchPara);

                // Files become available as they are enumerated, so consumers can take early ones
                // before the pass ends; nothing filters files already added by an earlier pass.
                foreach (var file in fileEnumerable)
                {
                    this.AddItemToRepositoryFileList(file);
                }
                this.lastFinishTime = DateTime.UtcNow;
                // This is set only after a pass enumerates every file without throwing. Once true,
                // GetNextRepositoryFile starts new passes only after ReIndexInterval, and this class never resets it.
                this.searchCompleted = true;
            }
            catch (Exception e)
            {
                // On failure lastFinishTime and searchCompleted keep their previous values, so a
                // failed first pass leaves the search incomplete and the next empty-list call
                // queues another.
                ElvaRiaPackageUtil.Log.LoggerManager<ElvaRia.Upload.Components.CvLogger>.RecordMessage(e, null,
                                               "{306100DC-025F-4E2B-AC2A-EEE10886E2BD}");
            }
            finally
            {
                // Released in finally so a later pass can start even after an exception.
                Interlocked.Exchange(ref this.running, 0);
            }
        }

        private Stream GetDataStreamByChecksum(Guid checksum)
        {
            var              fileSearcher = this.GetService<IFileSearcher>();
            return fileSearcher.GetDataStream(checksum);
        }

        private bool IsFileSearchCompleted()
        {
            return this.searchCompleted;
        }

        private bool IsTimeToReindex()
        {
            // Strict comparison: a pass is due only after more than ReIndexInterval has elapsed;
            // with the default zero interval any later moment qualifies.
            if (this.searchCompleted
                && this.lastFinishTime + this.ReIndexInterval < DateTime.UtcNow)
            {
                return true;
            }

            return false;
        }

        public int RetrieveFileTimeout
        {
            get;
            set;
        }

        public TimeSpan ReIndexInterval
        {
            get;
            set;
        }


        #region IOnlineFileSearcher Members

        Stream IOnlineFileSearcher.GetDataStream(Guid checksum)
        {
            return GetDataStreamByChecksum(checksum);
        }

        LibraryOnlineFileInfo IOnlineFileSearcher.GetNextFile()
        {
            // Space is checked before the list, so a low-space IOException is thrown even when
            // files are waiting.
            var spaceManager = this.GetService<ISpaceManager>();
            bool isEnoughSpace = spaceManager.IsEnoughSpace();
            if (!isEnoughSpace)
            {
                // free up some space
                if (!this.initialFreeUpPerformed)
                {
                    // If this free-up succeeds the flag stays false, so a later shortage gets
                    // another free-up attempt.
                    spaceManager.FreeUpSpace();

                    isEnoughSpace = spaceManager.IsEnoughSpace();
                    if (!isEnoughSpace)
                    {
                        this.initialFreeUpPerformed = true;
                    }
                }

                if (!isEnoughSpace)
                {
                    var errorString = "Not enough space in ElvaRia Library data repository.";
                    throw new IOException(errorString);
                }
            }

            // Stays null when the list is empty, which also means a background pass may just have
            // been queued.
            LibraryOnlineFileInfo file = null;
            var repositoryFile = this.GetNextRepositoryFile();
            if (repositoryFile != null)
            {
                file = repositoryFile.ConvertToRemoteFileInfoOnline();
            }

            return file;
        }

        bool IOnlineFileSearcher.IsSearchCompleted()
        {
            return this.IsFileSearchCompleted();
        }

        #endregion

        #region  Queue And Item Operation

        private RepositoryFileInfo GetItemFromRepositoryFileList()
        {
            bool accessLock = false;
            try
            {
                RepositoryFileInfo nextRepositoryFile = null;
                do
                {
                    // Spins until the flag is taken; the loop ends only while holding it, so the
                    // finally block releases it on every return path.
                    accessLock = (Interlocked.CompareExchange(ref this.listAccessLock, 1, 0) == 0);
                    if (accessLock)
                    {
                        if (this.repositoryFileList.Count > 0)
                        {
                            // Taking index 0 hands out files in the order the pass added them; an
                            // empty list yields null.
                            nextRepositoryFile = this.repositoryFileList[0];
                            this.repositoryFileList.RemoveAt(0);
                        }
                    }
                } while (!accessLock);

                return nextRepositoryFile;
            }
            finally
            {
                if (accessLock)
                {
                    Interlocked.Exchange(ref this.listAccessLock, 0);
                }
            }
        }

        private void AddItemToRepositoryFileList(RepositoryFileInfo repositoryFile)
        {
            bool accessLock = false;
            try
            {
                do
                {
                    // Same spin as the reader, so an append never overlaps a removal.
                    accessLock = (Interlocked.CompareExchange(ref this.listAccessLock, 1, 0) == 0);
                    if (accessLock)
                    {
                        this.repositoryFileList.Add(repositoryFile);
                    }
                } while (!accessLock);
            }
            finally
            {
                if (accessLock)
                {
                    Interlocked.Exchange(ref this.listAccessLock, 0);
                }
            }
        }

        #endregion
    }
}
