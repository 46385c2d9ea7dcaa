/*
 * Event data from a process monitor: the parameter it was given, a deletion state, and an
 * exception that may be null.
 */
using System;

using ElvaRia.Library.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models
{
    internal class ProcessMonitorEventArgs : EventArgs
    {
        public ProcessMonitorParameter Parameter
        {
            get;
            set;
        }

        public LibraryContentDeletionState LibraryContentDeletionState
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
