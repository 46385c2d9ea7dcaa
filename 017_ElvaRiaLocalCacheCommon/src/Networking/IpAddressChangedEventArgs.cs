using System;
using System.Net;

namespace ElvaRia.LocalCache.Common.Networking
{
    public class IpAddressChangedEventArgs : EventArgs
    {
        public IPAddress IpAddress { get; }

        public IpAddressChangedEventArgs(IPAddress ipAddress)
        {
            IpAddress = ipAddress;
        }
    }
}
