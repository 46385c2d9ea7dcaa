/*
 * Event data carrying a record list type, an organize type and a flag that tells whether anything
 * changed.
 */
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;

using System;


namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models
{
    class RecordListOrganizerEventArgs : EventArgs
    {
        public Boolean Changed { get; set; }

        public RecordListTypes RecordListType { get; set; }
        public RecordOrganizeTypes RecordOrganizeType { get; set; }
    }
}
