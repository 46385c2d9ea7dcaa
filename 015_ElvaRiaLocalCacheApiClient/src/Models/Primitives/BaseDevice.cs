/*
 * Carries only the device name, which RegisterDevice rejects when null or blank.
 */
namespace ElvaRia.LocalCache.ApiClient.Models.Primitives
{
    public class BaseDevice
    {
        public string DeviceName { get; set; }
    }
}
