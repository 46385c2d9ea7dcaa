/*
 * Numbering starts at 1, so the default value 0 names no member.
 */
namespace ElvaRia.LocalCache.Sockets.Models.Enums
{
    public enum DeviceUpdateStatus : byte
    {
        SCHEDULED = 1, IN_PROGRESS = 2, COMPLETED = 3, ERROR = 4
    }
}
