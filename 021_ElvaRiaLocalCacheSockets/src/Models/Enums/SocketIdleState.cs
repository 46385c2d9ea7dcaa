/*
 * Unknown is 0, the default, and ReadIdle, WriteIdle and AllIdle follow as 1 to 3.
 */
namespace ElvaRia.LocalCache.Sockets.Models.Enums
{
    public enum SocketIdleState
    {
        Unknown = 0,
        ReadIdle,
        WriteIdle,
        AllIdle
    }
}
