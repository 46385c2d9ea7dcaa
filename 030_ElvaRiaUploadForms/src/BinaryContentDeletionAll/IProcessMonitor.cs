/*
 * A monitor that is started with a parameter, stopped without one, and reports state changes
 * through an event. The removal command starts it once per record.
 */
using System;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll
{
    using System;

    internal interface IProcessMonitor
    {
        event EventHandler<ProcessMonitorEventArgs> ProcessStateChanged;

        void Start(ProcessMonitorParameter para);
        void Stop();
    }
}
