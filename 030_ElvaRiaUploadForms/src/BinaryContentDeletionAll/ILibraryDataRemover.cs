/*
 * Contract for removing records' binary data and for stopping that removal. It raises events for
 * the whole run and for each record. The removal command disables itself between the run's start
 * and its completion or abort, and starts or stops the process monitor on each record's events.
 */
using System;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll
{
    using System;

    internal interface ILibraryDataRemover
    {
        event EventHandler<LibraryDataRemoverEventArgs> ProcessStarted;
        event EventHandler<LibraryDataRemoverEventArgs> ProcessCompleted;
        event EventHandler<LibraryDataRemoverEventArgs> ProcessAborted;

        event EventHandler<LibraryDataRemoverEventArgs> RecordProcessStarted;
        event EventHandler<LibraryDataRemoverEventArgs> RecordProcessCompleted;
        event EventHandler<LibraryDataRemoverEventArgs> RecordProcessAborted;

        void RemoveBinaryDataAsync(LibraryDataRemoverParameter para);
        void StopRemoving(LibraryDataRemoverParameter para);
    }
}
