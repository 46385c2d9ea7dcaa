/*
 * Event data carrying the parameter a library data manager was given and an exception, which may
 * be null.
 */
using System;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models
{
    internal class LibraryDataManagerEventArgs : EventArgs
    {
        public LibraryDataManagerParameter Parameter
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
