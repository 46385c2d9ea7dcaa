/*
 * Declares two internal contracts for content deletion. A reporter gets and sets results at
 * record, chapter and file-status level. A remover removes chapter data.
 */
using System;
using ElvaRia.Library.Components.Host.Controllers;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Controller.FFProbe;

namespace ElvaRia.Library.Components.Host
{
    internal interface ILibraryContentDeletionReporter
    {
        LibraryContentDeletionRecordResult GetRecordResult(LibraryRecordData record);
        void SetRecordResult(LibraryContentDeletionRecordResult recordResult);
        /// <summary>
        /// Removes results by an array of record ids rather than by record data.
        /// </summary>
        void RemoveRecordResults(Int32[] recordIds);
        LibraryContentDeletionChapterResult GetChapterResult(LibraryRecordData record, LibraryChapterData chapter);
        /// <summary>
        /// The chapter and file-status setters also take the enclosing result objects, while the
        /// getters take the underlying record, chapter and file-status data.
        /// </summary>
        void SetChapterResult(LibraryContentDeletionRecordResult recordResult, LibraryContentDeletionChapterResult chapterResult);
        LibraryContentDeletionFileStatusResult GetFileStatusResult(LibraryRecordData record, LibraryChapterData chapter, LibraryFileStatus fileStatus);
        void SetFileStatusResult(LibraryContentDeletionRecordResult recordResult, LibraryContentDeletionChapterResult chapterResult, LibraryContentDeletionFileStatusResult fileStatusResult);
    }

    internal interface ILibraryDataRemover 
    {
        void RemoveChapter(LibraryChapterData chapter);
    }
}
