/*
 * Sends single device alerts to the Local Cache API, one for each error, warning or resolution.
 * Each public method fixes the alert status and passes its arguments to ReportAlert. ReportAlert
 * builds one DeviceAlert and sends it through the API client. The caller gets the client's task as
 * it stands.
 */
using System.Collections.Generic;
using System.Threading.Tasks;
using ElvaRia.LocalCache.ApiClient.Contracts;
using ElvaRia.LocalCache.ApiClient.Models;
using ElvaRia.LocalCache.Common.Device;

namespace ElvaRia.LocalCache.RemoteLogging.Alerts
{
    public class AlertReporter : IAlertReporter
    {
        private readonly ILocalCacheApiClient _apiClient;
        private readonly IDeviceStore _deviceStore;

        public AlertReporter(ILocalCacheApiClient apiClient, IDeviceStore deviceStore)
        {
            _apiClient = apiClient;
            _deviceStore = deviceStore;
        }

        public Task<bool> ReportError(string key, string target, string description)
        {
            return ReportAlert(DeviceAlertStatus.Error, key, target, description);
        }

        public Task<bool> ReportWarning(string key, string target, string description)
        {
            return ReportAlert(DeviceAlertStatus.Warning, key, target, description);
        }

        public Task<bool> ReportAlertResolved(string key, string target, string description)
        {
            return ReportAlert(DeviceAlertStatus.Resolved, key, target, description);
        }

        private Task<bool> ReportAlert(DeviceAlertStatus status, string key, string target, string description)
        {
            var alert = new DeviceAlert
            {
                Key = key,
                Status = status,
                Target = target,
                Description = description,
            };

            // The device is looked up on every call rather than captured at construction. The
            // device is always taken from the store at this point, and the single alert is wrapped
            // in a one-element list.
            return _apiClient.ReportAlerts(_deviceStore.GetDevice(), new List<DeviceAlert> { alert });
        }
    }
}
