/*
 * Event arguments that hold a settable cancel flag and a message text.
 */
using System;

namespace ElvaRia.Upload.Forms
{
    class ProcedureAbortingEventArgs : EventArgs
    {
        public bool Cancelled { get; set; }
        public string Message { get; set; }
    }
}
