/*
 * Carries the exception and message describing why a job was aborted.
 */
using System;

namespace ElvaRia.LocalCache.Manager.Models.ControllerDataModels
{
    public class JobAbortedEventArgs : EventArgs
    {
        public Exception Exception { get; set; }
        public string Message { get; set; }
    }
}
