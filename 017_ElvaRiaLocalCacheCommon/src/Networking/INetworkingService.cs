/*
 * Contract for the plain and secure ports, each a 16-bit unsigned value from 0 to 65535, plus the
 * current IP address and an event for address changes.
 */
using System.Net;

namespace ElvaRia.LocalCache.Common.Networking
{
    public interface INetworkingService
    {
        System.UInt16 Port { get; set; }
        System.UInt16 SecurePort { get; set; }
        IPAddress CurrentIpAddress { get; }

        event IpAddressChangedEventHandler OnIpAddressChange;
    }

    public delegate void IpAddressChangedEventHandler(object sender, IpAddressChangedEventArgs eventArgs);
}
