/*
 * Holds the selected record list type and raises an event when a list is selected. The removal
 * command reads this type to choose its record ordering.
 */
using System;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll
{
    using System;

    internal interface IRecordListManager
    {
        event EventHandler<RecordListManagerEventArgs> RecordListSelected;
        RecordListTypes SelectedRecordListType { get; set; }
    }
}
