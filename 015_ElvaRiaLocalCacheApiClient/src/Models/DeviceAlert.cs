/*
 * Describes one alert reported for a device. The status values start at 1, so the default 0
 * matches no named member.
 */
namespace ElvaRia.LocalCache.ApiClient.Models
{
    public class DeviceAlert
    {
        public string Key { get; set; }
        public DeviceAlertStatus Status { get; set; }
        public string Target { get; set; }

        public string Description { get; set; }
    }

    public enum DeviceAlertStatus
    {
        Warning = 1,
        Error = 2,
        Resolved = 3
    }
}
