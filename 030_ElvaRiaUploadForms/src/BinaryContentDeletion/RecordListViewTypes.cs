/*
 * Kinds of record list view: ready to delete, deleted, failed or undefined.
 */
namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    internal enum RecordListViewTypes
    {
        ReadyToDelete,
        Deleted,
        Failed,
        Undefined,
    }
}
