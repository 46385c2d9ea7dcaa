/*
 * Completion event arguments that carry the finished run's OnlineDataArchivePara.
 */
using System;

namespace ElvaRia.Upload.Components
{
    public class OnlineDataArchivingCompletedEventArgs : EventArgs
    {
        public OnlineDataArchivePara Para { get; set; }
    }
}
