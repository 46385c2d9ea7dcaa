/*
 * Input for a library data remover: a Stopping flag and the records selected for removal, whose
 * list starts empty instead of null.
 */
using System.Collections.Generic;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models
{
    internal class LibraryDataRemoverParameter
    {
        public LibraryDataRemoverParameter()
        {
            this.SelectedLibraryRecordModels = new List<LibraryRecordModel>();
        }

        public bool Stopping
        {
            get;
            set;
        }

        public List<LibraryRecordModel> SelectedLibraryRecordModels
        {
            get;
            set;
        }
    }
}
