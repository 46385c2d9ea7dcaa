namespace ElvaRia.Library.DownloadService.Client
{
    using System;

    public class RecordStatusChangedEventArgs : EventArgs
    {
        /// <summary>
        /// Gets or sets the record details.
        /// </summary>
        public RecordContent RecordDetails { get; set; }

        /// <summary>
        /// The poller sets this to true when an item is downloading but its progress is not
        /// monitored.
        /// </summary>
        public bool ShowDownloadProgress { get; set; }
    }
}
