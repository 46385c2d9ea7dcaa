/*
 * Declares download operations on a record: queue it, read its progress, cancel it, and open a
 * remote URI as a stream.
 */
using System;
using System.IO;

namespace ElvaRia.Library.DownloadService
{
    public interface IDownloadManager
    {
        void QueueItem(RecordContent record);

        ProcessProgress GetItemProgress(RecordContent record);

        Stream GetRemoteResource(Uri resourceUri);

        bool CancelItem(RecordContent record);
    }
}
