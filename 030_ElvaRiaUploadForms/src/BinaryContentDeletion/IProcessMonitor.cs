/*
 * A monitor that callers start and stop, and that reports state changes through an event.
 */
namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    using System;

    internal interface IProcessMonitor
    {
        event EventHandler<ProcessMonitorEventArgs> ProcessStateChanged;

        void Start();
        void Stop();
    }
}
