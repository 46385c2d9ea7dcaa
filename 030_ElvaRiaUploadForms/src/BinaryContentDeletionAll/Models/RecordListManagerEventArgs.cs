/*
 * Event data naming which record list, as a RecordListTypes value, the event concerns.
 */
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;

using System;


namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models
{
    class RecordListManagerEventArgs : EventArgs
    {
        public RecordListTypes RecordListType { get; set; }
    }
}
