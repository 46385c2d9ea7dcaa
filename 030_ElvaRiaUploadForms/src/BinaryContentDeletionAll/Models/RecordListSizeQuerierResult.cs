/*
 * Size query output: an item count, an approximate size as a 64-bit total, and that size scaled to
 * a named unit.
 */
using System;


namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models
{
    class RecordListSizeQuerierResult
    {
        public Int32 TotalNumber { get; set; }
        public Int64 TotalApproximateSize { get; set; }
        public Double TotalApproximateSizeInUnit { get; set; }
        public String TotalApproximateUnitName { get; set; }
    }
}
