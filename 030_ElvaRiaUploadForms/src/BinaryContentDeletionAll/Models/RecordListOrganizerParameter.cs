/*
 * An input pair of record list type and organize type, matching RecordListOrganizerEventArgs
 * without its Changed flag.
 */
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;



namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models
{
    class RecordListOrganizerParameter
    {
        public RecordListTypes RecordListType { get; set; }
        public RecordOrganizeTypes RecordOrganizeType { get; set; }
    }
}
