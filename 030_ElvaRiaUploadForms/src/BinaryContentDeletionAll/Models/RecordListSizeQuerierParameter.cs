/*
 * Query input made of a record list type and one LibraryRecordModel, which stays null until it is
 * set.
 */
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;



namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models
{
    class RecordListSizeQuerierParameter
    {
        public RecordListTypes RecordListType { get; set; }
        public LibraryRecordModel LibraryRecordModel { get; set; }
    }
}
