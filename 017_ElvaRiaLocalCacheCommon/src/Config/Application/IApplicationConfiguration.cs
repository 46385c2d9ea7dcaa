/*
 * Read-only application settings: listen ports and bind addresses, bandwidth limit, socket
 * connection method, debug logging and minimum cache store size.
 */
using System.Collections.Generic;
using System.Net;

namespace ElvaRia.LocalCache.Common.Config.Application
{
    public interface IApplicationConfiguration
    {
        ushort Port { get; }
        ushort SecurePort { get; }
        List<IPAddress> BindAddresses { get; }
        long BandwidthLimit { get; }
        SocketConnectionMethod ConnectionMethod { get; }
        bool LogDebug { get; }
        long MinimumCacheStoreSize { get; }
    }
}
