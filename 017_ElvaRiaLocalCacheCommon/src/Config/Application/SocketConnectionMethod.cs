/*
 * Transport choices for the socket connection; Auto, as value zero, is the enum's default.
 */
namespace ElvaRia.LocalCache.Common.Config.Application
{
    public enum SocketConnectionMethod
    {
        Auto,
        WebSocket,
        ServerSentEvents,
        LongPolling,
        TcpSocket
    }
}
