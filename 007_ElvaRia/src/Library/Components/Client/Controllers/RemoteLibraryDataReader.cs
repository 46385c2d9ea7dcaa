/*
 * Reads library categories, records and chapters from a remote server and returns them as the
 * local library data types, so a remote library can be browsed through ILibraryDataReader. Each
 * contract member calls a private method that resolves ILibraryServerService from the service
 * container and queries the server. The answer is then passed through DatabaseResultConverter.
 * Single-item reads return null when the server returns null, while list reads return an empty
 * array instead. Querying by file status has no server call behind it and throws.
 */
using System;
using System.ComponentModel.Design;
using System.Linq;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.Components.Client.Controllers
{
    /// <summary>
    /// Library data reader which reads records from remote library database.
    /// </summary>
    internal class RemoteLibraryDataReader : IDisposable, IServiceProvider,
        ILibraryDataReader
    {

        #region IDisposable and IServiceProvider members
        private bool disposed;
        private ServiceContainer services;
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Only the service container is released, and errors from it are swallowed. The disposing
        /// flag is not consulted since nothing else is held.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    services.Dispose();
                }
                catch
                {
                }
                disposed = true;
            }
        }

        /// <summary>
        /// The container falls back to the parent provider when it lacks a match; with no container
        /// the result is null.
        /// </summary>
        object System.IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            else
            {
                return null;
            }
        }

        #endregion

        #region ILibraryDataReader Members

        LibraryCategoryData ILibraryDataReader.GetCategory(int categoryId)
        {
            return GetCategoryFromRemote(categoryId);
        }

        LibraryCategoryData[] ILibraryDataReader.GetChildCategories(int categoryId)
        {
            return GetChildCategoriesFromRemote(categoryId);
        }

        LibraryRecordData[] ILibraryDataReader.GetChildRecords(int categoryId)
        {
            return GetChildRecordsFromRemote(categoryId);
        }

        LibraryRecordData ILibraryDataReader.GetRecord(int recordId)
        {
            return GetRecordFromRemote(recordId);
        }

        LibraryChapterData[] ILibraryDataReader.GetChildChapters(int recordId)
        {
            return GetChildChaptersFromRemote(recordId);
        }

        LibraryChapterData ILibraryDataReader.GetChapter(int chapterId)
        {
            return GetChapterFromRemote(chapterId);
        }

        /// <summary>
        /// No server call backs this query, so it always throws NotSupportedException.
        /// </summary>
        int[] ILibraryDataReader.GetRecordIdsByLibraryFileStatus(LibraryFileStatus libraryFileStatus)
        {
            throw new NotSupportedException("Querying records by file status is not supported in remote client.");
        }

        #endregion

        #region Public constructors and destructor

        /// <summary>
        /// The container chains to parentProvider. Every read calls the resolved
        /// ILibraryServerService directly, so that service has to be reachable through it.
        /// </summary>
        public RemoteLibraryDataReader(IServiceProvider parentProvider)
        {

            services = new ServiceContainer(parentProvider);
        }

        ~RemoteLibraryDataReader()
        {
            this.Dispose(false);
        }

        #endregion

        #region Private methods
        /// <summary>
        /// A null server result is returned as null rather than converted.
        /// </summary>
        private LibraryCategoryData GetCategoryFromRemote(int categoryId)
        {
            var accessor = services.GetService<ILibraryServerService>();
            DatabaseCategoryResult result = accessor.GetDatabaseCategory(categoryId);
            if (result == null)
            {
                return null;
            }
            LibraryCategoryData category =
                DatabaseResultConverter.ConvertToLibraryCategoryData(result);
            return category;
        }

        /// <summary>
        /// The server answers with a category result, and only its ChildCategories member is
        /// converted. A null result becomes an empty array.
        /// </summary>
        private LibraryCategoryData[] GetChildCategoriesFromRemote(int categoryId)
        {
            var accessor = services.GetService<ILibraryServerService>();
            DatabaseCategoryResult result = accessor.GetDatabaseCategoryChildCategories(categoryId);
            if (result != null)
            {
                LibraryCategoryData[] childCategories =
                    DatabaseResultConverter.ConvertToLibraryCategoryDataArray(result.ChildCategories);
                return childCategories;
            }
            return new LibraryCategoryData[] { };
        }

        /// <summary>
        /// Uses the server's child-videos call and converts the ChildRecords member of the same
        /// category result type. A null result gives an empty array.
        /// </summary>
        private LibraryRecordData[] GetChildRecordsFromRemote(int categoryId)
        {
            var accessor =
                services.GetService<ILibraryServerService>();
            DatabaseCategoryResult result = accessor.GetDatabaseCategoryChildVideos(categoryId);
            if (result != null)
            {
                LibraryRecordData[] childRecords =
                    DatabaseResultConverter.ConvertToLibraryRecordDataArray(result.ChildRecords);
                return childRecords;
            }
            return new LibraryRecordData[] { };
        }

        /// <summary>
        /// A null server result stays null; any other result is converted into one
        /// LibraryRecordData.
        /// </summary>
        private LibraryRecordData GetRecordFromRemote(int recordId)
        {
            var accessor =
                services.GetService<ILibraryServerService>();
            DatabaseRecordResult result = accessor.GetDatabaseRecord(recordId);
            if (result == null)
            {
                return null;
            }
            LibraryRecordData record =
                DatabaseResultConverter.ConvertToLibraryRecordData(result);
            return record;
        }

        /// <summary>
        /// A record's chapters come back inside a record result, and its Chapters member is
        /// converted. A null result gives an empty array.
        /// </summary>
        private LibraryChapterData[] GetChildChaptersFromRemote(int recordId)
        {
            var accessor =
                services.GetService<ILibraryServerService>();
            DatabaseRecordResult result = accessor.GetDatabaseRecordChapters(recordId);
            if (result != null)
            {
                LibraryChapterData[] chapters =
                    DatabaseResultConverter.ConvertToLibraryChapterDataArray(result.Chapters);
                return chapters;
            }
            return new LibraryChapterData[] { };
        }

        /// <summary>
        /// A null result gives null, matching the other single-item reads; any other result is
        /// converted into one LibraryChapterData.
        /// </summary>
        private LibraryChapterData GetChapterFromRemote(int chapterId)
        {
            var accessor =
                services.GetService<ILibraryServerService>();
            DatabaseChapterResult result = accessor.GetDatabaseChapter(chapterId);
            if (result == null)
            {
                return null;
            }
            LibraryChapterData chapter =
                DatabaseResultConverter.ConvertToLibraryChapterData(result);
            return chapter;
        }
        #endregion
    }
}
