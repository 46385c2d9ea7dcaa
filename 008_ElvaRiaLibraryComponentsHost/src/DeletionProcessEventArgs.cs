/*
 * Data for deletion-process events: an opaque state, the record and chapter ids, and any error.
 */
using System;

namespace ElvaRia.Library.Components.Host
{
    public class DeletionProcessEventArgs : EventArgs
    {
        public Object State { get; set; }
        public Int32 RecordId { get; set; }
        public Int32 ChapterId { get; set; }
        public Exception Error { get; set; }
    }
}
