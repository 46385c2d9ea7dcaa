/*
 * Contract with an ArchiveData call and two events, one for aborted and one for completed
 * archiving.
 */
using System;

namespace ElvaRia.Upload.Components {
    public interface IOnlineDataArchiver {
        event EventHandler<OnlineDataArchivingAbortedEventArgs> OnlineDataArchivingAborted;
        event EventHandler<OnlineDataArchivingCompletedEventArgs> OnlineDataArchivingCompleted;
        void ArchiveData ( OnlineDataArchivePara para );
    }
}
