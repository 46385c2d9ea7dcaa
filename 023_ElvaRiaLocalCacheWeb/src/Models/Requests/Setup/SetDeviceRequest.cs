/*
 * Request body that carries a single device name string.
 */
namespace ElvaRia.LocalCache.Web.Models.Requests.Setup
{
    public class SetDeviceRequest
    {
        public string Name { get; set; }
    }
}
