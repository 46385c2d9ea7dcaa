/*
 * How a record list is laid out: not at all, as a tree, or as a data grid.
 */
namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels
{
    internal enum RecordOrganizeTypes
    {
        None,
        Tree,
        DataGrid,
    }
}
