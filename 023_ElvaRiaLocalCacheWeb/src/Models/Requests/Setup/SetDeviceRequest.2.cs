/*
 * Request body carrying the device name sent during setup.
 */
namespace ElvaRia.LocalCache.Web.Models.Requests.Setup
{
    public class SetDeviceRequest
    {
        public string Name { get; set; }
    }
}
