/*
 * Event data that bundles a size query's parameter with a settable result the handler can fill.
 */
using System;


namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models
{
    class RecordListSizeQuerierEventArgs : EventArgs
    {
        public RecordListSizeQuerierParameter Parameter { get; set; }
        public RecordListSizeQuerierResult Result { get; set; }
    }
}
