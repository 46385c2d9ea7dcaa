/*
 * Declares what a Local Cache API client offers: registering a device, reporting its errors,
 * alerts and current version, and checking whether the API answers a ping.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using ElvaRia.LocalCache.ApiClient.Models;
using ElvaRia.LocalCache.ApiClient.Models.Primitives;
using ElvaRia.LocalCache.Common.Device;

namespace ElvaRia.LocalCache.ApiClient.Contracts
{
    public interface ILocalCacheApiClient
    {
        Task<DeviceViewModel> RegisterDevice(BaseDevice device);

        Task<bool> ReportDeviceErrors(Device device, IEnumerable<DeviceError> errors);

        Task<bool> ReportAlerts(Device device, IEnumerable<DeviceAlert> alerts);

        Task<bool> Ping();

        Task<bool> ReportCurrentVersion(Device device, string versionNumber);
    }
}
