/*
 * Event data for application state events, carrying a Device object set once at construction.
 */
using System;
using ElvaRia.LocalCache.Common.Device;

namespace ElvaRia.LocalCache.Common.Application
{
    public class ApplicationStateEventArgs : EventArgs
    {
        public Device.Device Device { get; }
        public ApplicationStateEventArgs(Device.Device device)
        {
            Device = device;
        }
    }
}
