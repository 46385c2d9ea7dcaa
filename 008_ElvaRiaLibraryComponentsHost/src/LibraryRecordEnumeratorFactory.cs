/*
 * Builds library record enumerators over a database file. One is a descending enumerator
 * identified by a Guid that buffers a given number of record ids, and the other enumerates by
 * category. The internal pair builds the binary-content-deletion variants with the same settings
 * and returns them through the same ILibraryRecordEnumerator interface. Each method sets
 * properties on a new instance before returning it.
 */
using System;
using ElvaRia.Library.Components.Host.Controllers;
using ElvaRia.Library.Components.Host.Controllers.LibraryRecordEnumerator;
using ElvaRia.Library.Components.Host.Controllers.LibraryBinaryDeletion;

namespace ElvaRia.Library.Components.Host
{
    /// <summary>
    /// Static factory for creating library record enumerator instances.
    /// </summary>
    public static class LibraryRecordEnumeratorFactory
    {
        #region Public Static Methods

        public static ILibraryRecordEnumerator CreateDescendingEnumerator(
            IServiceProvider parentProvider, string databaseFilePath, Guid enumeratorId, int recordBufferSize)
        {
            // The path, id and buffer size are assigned after construction, so the instance is
            // fully configured before the caller receives it.
            LibraryRecordDescendingEnumerator enumerator = new LibraryRecordDescendingEnumerator(parentProvider);
            enumerator.DatabaseFilePath = databaseFilePath;
            enumerator.EnumeratorId = enumeratorId;
            enumerator.RecordIdBufferSize = recordBufferSize;

            return enumerator;
        }

        public static ILibraryRecordEnumerator CreateByCategoryEnumerator(
            IServiceProvider parentProvider, string databaseFilePath)
        {
            LibraryRecordByCategoryEnumerator enummerator = new LibraryRecordByCategoryEnumerator(parentProvider);
            enummerator.DatabaseFilePath = databaseFilePath;
            return enummerator;
        }

        #region For Library Binary Deletion

        /// <summary>
        /// Internal, so only this assembly can create the deletion variant. Its arguments and
        /// assignments mirror CreateDescendingEnumerator.
        /// </summary>
        internal static ILibraryRecordEnumerator CreateLibraryBinaryContentDeletionDescendingEnumerator(
            IServiceProvider parentProvider, string databaseFilePath, Guid enumeratorId, int recordBufferSize)
        {
            LibraryBinaryContentDeletionRecordDescendingEnumerator enumerator = 
                new LibraryBinaryContentDeletionRecordDescendingEnumerator(parentProvider);

            enumerator.DatabaseFilePath = databaseFilePath;
            enumerator.EnumeratorId = enumeratorId;
            enumerator.RecordIdBufferSize = recordBufferSize;

            return enumerator;
        }

        /// <summary>
        /// Same as CreateByCategoryEnumerator but for the deletion variant. As there, only the
        /// database path is set.
        /// </summary>
        internal static ILibraryRecordEnumerator CreateLibraryBinaryContentDeletionRecordByCategoryEnumerator(
            IServiceProvider parentProvider, string databaseFilePath)
        {
            LibraryBinaryContentDeletionRecordByCategoryEnumerator enummerator = 
                new LibraryBinaryContentDeletionRecordByCategoryEnumerator(parentProvider);

            enummerator.DatabaseFilePath = databaseFilePath;
            return enummerator;
        }

        #endregion

        #endregion
    }
}
