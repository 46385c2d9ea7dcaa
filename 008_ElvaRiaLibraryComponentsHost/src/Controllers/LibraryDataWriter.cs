/*
 * Writes chapter file-status flags and checksums through a DirectLibraryDataSource that is created
 * lazily on first use. The interface methods convert LibraryFileStatus to int and forward to
 * private helpers. The add and remove helpers reload the chapter row first, then write back the OR
 * or AND-NOT of the stored flags, and only when the value changes. BinaryDirPath, DatabaseFilePath
 * and LocalCacheDirPath must be set before the first write, because the data source copies them
 * once when it is created.
 */
using System;
using System.Linq;
using ElvaRia.Upload.Components;
using System.ComponentModel.Design;
using ElvaRiaPackageUtil;

namespace ElvaRia.Library.Components.Host.Controllers
{
    [CLSCompliant(false)]
    internal class LibraryDataWriter : IDisposable, IServiceProvider, ILibraryDataWriter
    {
        private bool disposed = false;
        private ServiceContainer services;
        private string binaryDirPath;
        private string databaseFilePath;
        private string localCacheDirPath;
        /// <summary>
        /// The factory reads the three path fields when Value is first touched. Changing a path
        /// afterwards does not reach the already-created data source.
        /// </summary>
        private Lazy<Data.Local.DirectLibraryDataSource> datasource;   // Thread safe lazy initialization.

        #region IDisposable Members

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                // Free other state (managed objects).
#pragma warning disable 168, UnusedVariable
                try
                {
                    // IsValueCreated is checked so that disposing never constructs the data source
                    // just to dispose it. The nested try keeps a failing data-source Dispose from
                    // skipping the service container.
                    if (this.datasource.IsValueCreated)
                    {
                        try 
                        {
                            this.datasource.Value.Dispose();
                        }
                        catch {}
                    }
                }
                catch { }
                try
                {
                    services.Dispose();
                }
                catch { }
#pragma warning restore 168, UnusedVariable

                this.disposed = true;
            }
        }

        #endregion

        #region IServiceProvider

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

        #endregion

        #region ILibraryDataWriter Members

        void ILibraryDataWriter.AddChapterFileStatus(int chapterId, LibraryFileStatus fileStatus)
        {
            var intFileStatus = (int)fileStatus;
            this.AddChapterFileStatus(chapterId, intFileStatus);
        }

        void ILibraryDataWriter.RemoveChapterFileStatus(int chapterId, LibraryFileStatus fileStatus)
        {
            var intFileStatus = (int)fileStatus;
            this.RemoveChapterFileStatus(chapterId, intFileStatus);
        }

        /// <summary>
        /// Applies to all chapters in a single data-source call, with no per-row reload.
        /// </summary>
        void ILibraryDataWriter.RemoveAllChaptersFileStatus(LibraryFileStatus fileStatus)
        {
            var intFileStatus = (int)fileStatus;
            this.RemoveChaptersFileStatus(intFileStatus);
        }

        /// <summary>
        /// Overwrites the whole stored value. Use AddChapterFileStatus or RemoveChapterFileStatus
        /// to change one flag and keep the others.
        /// </summary>
        void ILibraryDataWriter.UpdateChapterFileStatus(int chapterId, LibraryFileStatus fileStatus)
        {
            var intFileStatus = (int)fileStatus;
            this.UpdateChapterFileStatus(chapterId, intFileStatus);
        }

        void ILibraryDataWriter.UpdateChapterChecksum(int chapterId, string checksum)
        {
            // Null or empty is rejected before parsing, so an ArgumentException with a specific
            // message is raised for missing input.
            if (string.IsNullOrEmpty(checksum))
            {
                throw new ArgumentException("Checksum cannot be null or empty.");
            }
            var guid = Guid.Empty;
            // Only text that parses as a GUID is accepted. The stored string is derived from the
            // parsed Guid through ToUpper, not from the caller's raw text.
            if (!Guid.TryParse(checksum, out guid))
            {
                throw new ArgumentException("Checksum is not in a valid format");
            }
            var cs = guid.ToUpper();
            this.UpdateChapterChecksum(chapterId, cs);
        }

        #endregion

        #region Properties

        public string BinaryDirPath
        {
            get
            {
                return this.binaryDirPath;
            }
            set
            {
                if (string.IsNullOrEmpty(value))
                {
                    throw new ArgumentException("Binary directory path cannot be empty.");
                }
                if (this.binaryDirPath != value)
                {
                    this.binaryDirPath = value.TrimEnd(System.IO.Path.DirectorySeparatorChar) + System.IO.Path.DirectorySeparatorChar;
                }
            }
        }

        public string DatabaseFilePath
        {
            get
            {
                return this.databaseFilePath;
            }
            set
            {
                if (string.IsNullOrEmpty(value))
                {
                    throw new ArgumentException("Database file path cannot be empty.");
                }
                if (this.databaseFilePath != value)
                {
                    // Relative paths are resolved against the process's current directory when
                    // they are assigned, not later.
                    this.databaseFilePath = System.IO.Path.GetFullPath(value);
                }
            }
        }

        public string LocalCacheDirPath
        {
            get
            {
                return this.localCacheDirPath;
            }
            set
            {
                if (string.IsNullOrEmpty(value))
                {
                    throw new ArgumentException("Local cache directory path cannot be empty.");
                }
                if (this.localCacheDirPath != value)
                {
                    // Normalized the same way as BinaryDirPath, with exactly one trailing
                    // separator.
                    this.localCacheDirPath = value.TrimEnd(System.IO.Path.DirectorySeparatorChar) + System.IO.Path.DirectorySeparatorChar;
                }
            }
        }

        #endregion

        public LibraryDataWriter(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            // ExecutionAndPublication runs the factory at most once, even when several threads
            // make their first call concurrently. The data source gets this object as its service
            // provider.
            this.datasource = new Lazy<Data.Local.DirectLibraryDataSource>(() =>
                {
                    return new Data.Local.DirectLibraryDataSource(this)
                    {
                        BinaryDirPath = this.binaryDirPath,
                        DatabaseFilePath = this.databaseFilePath,
                        LocalCacheDirPath = this.localCacheDirPath,
                    };
                }, System.Threading.LazyThreadSafetyMode.ExecutionAndPublication);
        }

        ~LibraryDataWriter()
        {
            this.Dispose(false);
        }

        /// <summary>
        /// Updates the file status flag for the given chapter. This will overwrite the existing file status.
        /// </summary>
        /// <param name="chapterId"></param>
        /// <param name="fileStatus"></param>
        private void UpdateChapterFileStatus(int chapterId, int fileStatus)
        {
            // First access here creates the data source with whatever paths are set at that
            // moment.
            var datasource = this.datasource.Value;
            datasource.UpdateVideoChapterFileStatus(chapterId, fileStatus);
        }

        /// <summary>
        /// Adds the given file status flag for the given chapter on top of the existing flag.
        /// </summary>
        /// <param name="chapterId"></param>
        /// <param name="fileStatus"></param>
        private void AddChapterFileStatus(int chapterId, int fileStatus)
        {
            var datasource = this.datasource.Value;
            // Refresh the datasource first so we get the latest status.
            datasource.LoadVideoChapterSingle(chapterId);
            var chapterRow = datasource.RawData.CV_VideoChapters.FirstOrDefault(c => c.ID == chapterId);
            // A chapter id with no row raises a general Exception naming the id, rather than being
            // skipped.
            if (chapterRow == null)
            {
                throw new Exception(string.Format("Unable to find chapter row in database. Chapter: {0}", chapterId));
            }
            var oldStatus = chapterRow.FileStatus;
            // For example, a stored value of 0b0101 with 0b0010 added becomes 0b0111 and is
            // written. Adding 0b0100 leaves 0b0101 unchanged, so no update is sent.
            var newStatus = oldStatus | fileStatus;
            if (oldStatus != newStatus)
            {
                datasource.UpdateVideoChapterFileStatus(chapterId, newStatus);
            }
        }

        /// <summary>
        /// Removes the given file status flag for the given chapter from the existing flag.
        /// </summary>
        /// <param name="chapterId"></param>
        /// <param name="fileStatus"></param>
        private void RemoveChapterFileStatus(int chapterId, int fileStatus)
        {
            var datasource = this.datasource.Value;
            // Refresh the datasource first so we get the latest status.
            datasource.LoadVideoChapterSingle(chapterId);
            var chapterRow = datasource.RawData.CV_VideoChapters.FirstOrDefault(c => c.ID == chapterId);
            if (chapterRow == null)
            {
                throw new Exception(string.Format("Unable to find chapter row in database. Chapter: {0}", chapterId));
            }
            var oldStatus = chapterRow.FileStatus;
            // For example, a stored value of 0b0111 with 0b0010 removed becomes 0b0101. Removing a
            // bit that is not set leaves the value equal, so nothing is written.
            var newStatus = oldStatus & ~fileStatus;
            if (oldStatus != newStatus)
            {
                datasource.UpdateVideoChapterFileStatus(chapterId, newStatus);
            }
        }

        private void RemoveChaptersFileStatus(int fileStatus)
        {
            var datasource = this.datasource.Value;
            // The clearing for all chapters happens inside the data source.
            datasource.RemoveVideoChapterFileStatus(fileStatus);
        }

        private void UpdateChapterChecksum(int chapterId, string checksum)
        {
            var datasource = this.datasource.Value;
            datasource.UpdateVideoChapterChecksum(chapterId, checksum);
        }
    }
}
