/*
 * Wraps the ILibraryDataReader found through the parent service provider. GetCategory, GetRecord,
 * GetChapter and GetRecordIdsByLibraryFileStatus pass straight through to it. GetChildChapters
 * drops every chapter whose FileStatus already carries all bits of
 * LibraryFileStatus.BinaryMigrated. GetChildCategories and GetChildRecords throw
 * NotSupportedException, so through this reader a caller can go from a record to its chapters but
 * cannot list the children of a category. The inner reader is resolved again on every call, and no
 * results are kept between calls.
 */
using System;
using System.ServiceModel;
using System.Web;
using ElvaRia.Upload.Components;
using System.ComponentModel.Design;
using System.Collections.Generic;

namespace ElvaRia.Library.Components.Host.Controllers.LibraryBinaryDeletion
{
    /// <summary>
    /// LibraryDataReader wrapper class used in the library binary content  deletion routine.
    /// </summary>
    internal class LibraryBinaryContentDeletionDataReader : IDisposable, IServiceProvider, ILibraryDataReader
    {
        private bool disposed = false;
        /// <summary>
        /// Child container built over the constructor's parent provider. Every read method resolves
        /// its inner reader through it, and Dispose releases it.
        /// </summary>
        private ServiceContainer services;

        #region IDisposable Members

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The disposing flag is not consulted, so the finalizer path also disposes the container.
        /// The disposed flag turns later calls into no-ops, and the empty catch means a throwing
        /// container cannot stop that flag from being set.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                // Free other state (managed objects).
#pragma warning disable 168, UnusedVariable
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

        #region IServiceProvider Members

        /// <summary>
        /// Answers null once services is null; otherwise the container answers, and it hands any
        /// type not added to it on to the parent provider.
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

        #endregion

        #region ILibraryDataReader Members

        LibraryCategoryData ILibraryDataReader.GetCategory(int categoryId)
        {
            var libraryDataReader = this.GetService<ILibraryDataReader>();
            return libraryDataReader.GetCategory(categoryId);
        }

        LibraryCategoryData[] ILibraryDataReader.GetChildCategories(int categoryId)
        {
            throw new NotSupportedException();
        }

        LibraryRecordData[] ILibraryDataReader.GetChildRecords(int categoryId)
        {
            throw new NotSupportedException();
        }

        LibraryRecordData ILibraryDataReader.GetRecord(int recordId)
        {
            var libraryDataReader = this.GetService<ILibraryDataReader>();
            return libraryDataReader.GetRecord(recordId);
        }

        /// <summary>
        /// The result is never null: a null or empty inner result passes through
        /// RemoveAllContaining and comes back as an empty array.
        /// </summary>
        LibraryChapterData[] ILibraryDataReader.GetChildChapters(int recordId)
        {
            var libraryDataReader = this.GetService<ILibraryDataReader>();
            var chaptersFetched = libraryDataReader.GetChildChapters(recordId);
            var newList = new List<LibraryChapterData>();
            newList = this.RemoveAllContaining(chaptersFetched, LibraryFileStatus.BinaryMigrated);
            return newList.ToArray();
        }

        LibraryChapterData ILibraryDataReader.GetChapter(int chapterId)
        {
            var libraryDataReader = this.GetService<ILibraryDataReader>();
            return libraryDataReader.GetChapter(chapterId);
        }

        int[] ILibraryDataReader.GetRecordIdsByLibraryFileStatus(LibraryFileStatus libraryFileStatus)
        {
            var libraryDataReader = this.GetService<ILibraryDataReader>();
            return libraryDataReader.GetRecordIdsByLibraryFileStatus(libraryFileStatus);
        }

        #endregion

        public LibraryBinaryContentDeletionDataReader(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
        }

        ~LibraryBinaryContentDeletionDataReader()
        {
            this.Dispose(false);
        }

        /// <summary>
        /// Returns the chapters that do not have the given file status flag set.
        /// </summary>
        /// <param name="chapters"></param>
        /// <param name="targetFileStatus"></param>
        /// <returns></returns>
        private List<LibraryChapterData> RemoveAllContaining(LibraryChapterData[] chapters, LibraryFileStatus targetFileStatus)
        {
            // Null and empty input both give a new empty list rather than null.
            if (chapters == null || chapters.Length <= 0)
            {
                return new List<LibraryChapterData>();
            }
            var toReturn = new List<LibraryChapterData>();
            foreach (var chapter in chapters)
            {
                var fileStatus = chapter.FileStatus;
                // A chapter is kept unless it has every bit of the target. With a target of
                // 0b0100, a status of 0b0101 is dropped, while 0b0011 and 0b0000 are kept.
                if ((fileStatus & targetFileStatus) != targetFileStatus)
                {
                    toReturn.Add(chapter);
                }
            }
            return toReturn;
        }
    }
}
