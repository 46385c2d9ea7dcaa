/*
 * Holds an optional SignalR HTTP transport type; null leaves it unset.
 */
using Microsoft.AspNetCore.Http.Connections;

namespace ElvaRia.LocalCache.Sockets.Implementations.SignalR
{
    public class SignalRClientOptions
    {
        public HttpTransportType? TransportType { get; set; }
    }
}
