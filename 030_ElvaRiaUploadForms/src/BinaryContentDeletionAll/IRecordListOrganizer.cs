/*
 * Reads and sets how a record list is organized, with events raised while the type is changing and
 * after it has changed. SetOrganizeType reports success as a bool. The removal command uses
 * GetOrganizeType to choose between Tree and DataGrid ordering.
 */
using System;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll
{
    using System;

    internal interface IRecordListOrganizer
    {
        event EventHandler<RecordListOrganizerEventArgs> RecordOrganizerTypeChanging;
        event EventHandler<RecordListOrganizerEventArgs> RecordOrganizerTypeChanged;

        RecordOrganizeTypes GetOrganizeType(RecordListOrganizerParameter para);
        bool SetOrganizeType(RecordListOrganizerParameter para);
    }
}
