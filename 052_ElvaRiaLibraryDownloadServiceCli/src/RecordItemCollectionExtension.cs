namespace ElvaRia.Library.DownloadService.Client
{
    using System;
    using System.CodeDom;

    public static class RecordContentExtension
    {
        /// <summary>
        /// Gets a contet key.
        /// </summary>
        /// <param name="record"></param>
        /// <returns></returns>
        public static string GetKey(this RecordContent record)
        {
            // For example, ProductType 2 with RemoteId "A7" gives "2_A7", and a null RemoteId
            // gives "2_". The poller matches items only by this key.
            return string.Format("{0}_{1}", record.ProductType, record.RemoteId);
        }
    }

    /// <summary>
    /// Content complete event arguments.
    /// </summary>
    public class ContentCompleteEventArgs : EventArgs
    {
        /// <summary>
        /// Gets or sets the record details.
        /// </summary>
        public ElvaRia.Library.DownloadService.RecordContent RecordDetails { get; set; }
    }
}
