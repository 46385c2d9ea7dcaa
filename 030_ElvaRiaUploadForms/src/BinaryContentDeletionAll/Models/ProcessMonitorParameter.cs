/*
 * Input for a process monitor: a process id and a deletion state.
 */
using ElvaRia.Library.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models
{
    internal class ProcessMonitorParameter
    {
        public int ProcessId
        {
            get;
            set;
        }

        public LibraryContentDeletionState LibraryContentDeletionState
        {
            get;
            set;
        }
    }
}
