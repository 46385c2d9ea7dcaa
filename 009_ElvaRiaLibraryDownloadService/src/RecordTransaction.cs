/*
 * An asset and its transaction history as a plain class with no serialization attributes, unlike
 * RecordContent. Several fields parallel RecordContent under other names, such as AssetTitle and
 * Title or FileSize and Size, and ProductType here is the enum rather than an int.
 */
using System;
using System.Collections.Generic;


namespace ElvaRia.Library.DownloadService
{
    public class RecordTransaction
    {
        public string AssetId { get; set; }
        public ProductTypes ProductType { get; set; }

        public List<TransactionDetails> Transactions { get; set; }
        public string TrackingCode { get; set; }
        public long FileSize { get; set; }
        public Uri AssetCoverImageUrl { get; set; }

        public string AssetItemCode { get; set; }

        public string AssetTitle { get; set; }

        public string AssetSeriesName { get; set; }

        public string SubjectName { get; set; }

        public int CvcVideoId { get; set; }

        public DateTime AssetDateCreated { get; set; }

        public bool IsMaster { get; set; }

        public ulong SubjectId { get; set; }
    }
}
