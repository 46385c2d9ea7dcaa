/*
 * Event data for a library data remover: the parameter it was given, a deletion state, the record
 * models that succeeded and those that failed, a single record model and an exception.
 */
using System;
using System.Collections.Generic;

using ElvaRia.Library.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models
{
    internal class LibraryDataRemoverEventArgs : EventArgs
    {
        public LibraryDataRemoverEventArgs()
        {
            // Both lists start empty instead of null, so handlers can add to them or count them
            // straight away.
            this.SuccessfulLibraryRecordModels = new List<LibraryRecordModel>();
            this.FailedLibraryRecordModels = new List<LibraryRecordModel>();
        }

        public LibraryDataRemoverParameter Parameter
        {
            get;
            set;
        }

        public LibraryContentDeletionState LibraryContentDeletionState
        {
            get;
            set;
        }

        public List<LibraryRecordModel> SuccessfulLibraryRecordModels
        {
            get;
            set;
        }

        public List<LibraryRecordModel> FailedLibraryRecordModels
        {
            get;
            set;
        }

        public LibraryRecordModel LibraryRecordModel
        {
            get;
            set;
        }

        public Exception Exception
        {
            get;
            set;
        }
    }
}
