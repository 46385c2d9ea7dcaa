using System;
using ElvaRia.LocalCache.ApiClient.Contracts;
using ElvaRia.LocalCache.Common.Device;

namespace ElvaRia.LocalCache.RemoteLogging.SerilogSink
{
    public partial class RemoteLoggingSink
    {
        /// <summary>
        /// Batches of at most batchPostingLimit events are sent every period (DefaultPeriod when null).
        /// </summary>
        public RemoteLoggingSink(ILocalCacheApiClient apiClient, IDeviceStore deviceStore, int batchPostingLimit, TimeSpan? period)
            : base(batchPostingLimit, period ?? DefaultPeriod)
        {
            _apiClient = apiClient;
            _deviceStore = deviceStore;
        }
    }
}
