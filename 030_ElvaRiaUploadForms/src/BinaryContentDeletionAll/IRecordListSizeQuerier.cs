/*
 * Queries a record list's size, directly or through an Async variant, raises an event when a query
 * completes, and adds or removes the records being measured.
 */
using System;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll
{
    using System;

    internal interface IRecordListSizeQuerier
    {
        event EventHandler<RecordListSizeQuerierEventArgs> QueryCompleted;

        void QuerySizeAsync(RecordListSizeQuerierParameter para);
        void QuerySize(RecordListSizeQuerierParameter para);

        void AddRecord(RecordListSizeQuerierParameter para);
        void RemoveRecord(RecordListSizeQuerierParameter para);
    }
}
