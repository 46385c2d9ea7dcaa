/*
 * Kinds of record list. All is zero, and the others are separate powers of two.
 */
namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels
{
    internal enum RecordListTypes
    {
        All = 0,
        Removed = 1,
        Pending = 2,
        Failed = 4
    }
}
