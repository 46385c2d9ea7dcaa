/*
 * Event data that carries the exception, if any, associated with an aborted process.
 */
namespace ElvaRia.Upload.Components {
    using System;

    public class ProcessAbortedEventArgs : EventArgs {
        public Exception Exception { get; set; }
    }
}
