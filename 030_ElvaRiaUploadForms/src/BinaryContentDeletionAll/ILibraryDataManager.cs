/*
 * Contract for loading library data, directly or through an Async variant, with events for the
 * load's start, completion and abort. It also refreshes the file status of a single library
 * record.
 */
using System;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll
{
    using System;

    internal interface ILibraryDataManager
    {
        void LoadLibraryData(LibraryDataManagerParameter para);
 
         event EventHandler<LibraryDataManagerEventArgs> ProcessStarted;
        event EventHandler<LibraryDataManagerEventArgs> ProcessCompleted;
        event EventHandler<LibraryDataManagerEventArgs> ProcessAborted;

        void LoadLibraryDataAsync(LibraryDataManagerParameter para);
        void UpdateLibraryRecordFileStatus(LibraryRecordModel libraryRecordModel);
    }
}
