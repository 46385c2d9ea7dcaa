/*
 * Every value is explicit: Ok = 0, UpdateRecordNotFound = 1 and Error = 2.
 */
namespace ElvaRia.LocalCache.Sockets.Models.Enums
{
    public enum DeviceUpdateStatusResult
    {
        Ok = 0,
        UpdateRecordNotFound = 1,
        Error = 2
    }
}
