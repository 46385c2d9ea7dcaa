using ElvaRia.LocalCache.Sockets.Models.Enums;

namespace ElvaRia.LocalCache.Sockets.Models.Responses
{
    /// <summary>
    /// A response from update device status command indicating the result of actions
    /// </summary>
    public class DeviceUpdateStatusResultResponse
    {
        /// <summary>
        /// Outcome of the device update status command, read from the server's reply.
        /// </summary>
        public DeviceUpdateStatusResult Result { get; set;}
    }
}
