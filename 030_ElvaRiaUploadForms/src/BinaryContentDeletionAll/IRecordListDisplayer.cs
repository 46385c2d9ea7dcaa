/*
 * Decides, for a record list type and a data model, whether an item is checkable, enabled and
 * visible, and whether its details are visible. IsCheckable returns a nullable bool, which allows
 * for no definite answer.
 */
using System;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll
{
    internal interface IRecordListDisplayer
    {
        Nullable<bool> IsCheckable(RecordListTypes recordListType, LibraryDataModel model);
        bool IsEnabled(RecordListTypes recordListType, LibraryDataModel model);
        bool IsVisible(RecordListTypes recordListType, LibraryDataModel model);
        bool AreDetailsVisible(RecordListTypes recordListType, LibraryDataModel model);
    }
}
