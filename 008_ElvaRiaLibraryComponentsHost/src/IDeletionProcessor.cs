/*
 * Contract for a disposable deletion processor that is also an IServiceProvider. Run takes an
 * opaque state. The events come in three levels: the whole process, each record and each chapter.
 * Each level has started, completed and aborted events, and all of them carry
 * DeletionProcessEventArgs.
 */
using System;
using System.Timers;
using ElvaRia.Library.Components.Host.Controllers;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Controller.FFProbe;

namespace ElvaRia.Library.Components.Host
{
    public interface IDeletionProcessor : IDisposable, IServiceProvider
    {
        event EventHandler<DeletionProcessEventArgs> ProcessStarted;
        event EventHandler<DeletionProcessEventArgs> ProcessCompleted;
        event EventHandler<DeletionProcessEventArgs> ProcessAborted;
        event EventHandler<DeletionProcessEventArgs> RecordDeletionStarted;
        event EventHandler<DeletionProcessEventArgs> RecordDeletionCompleted;
        event EventHandler<DeletionProcessEventArgs> RecordDeletionAborted;
        event EventHandler<DeletionProcessEventArgs> RecordChapterDeletionStarted;
        event EventHandler<DeletionProcessEventArgs> RecordChapterDeletionCompleted;
        event EventHandler<DeletionProcessEventArgs> RecordChapterDeletionAborted;

        void Run(Object state);
    }
}
