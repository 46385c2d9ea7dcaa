using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using ElvaRia.LocalCache.Common.Config.Application;
using ElvaRia.LocalCache.Utils;
using Microsoft.Extensions.Configuration;

namespace ElvaRia.LocalCache
{
    /// <summary>
    /// The service's settings from appsettings.json. Every key is required except BindAddresses,
    /// a comma list whose absence means every address.
    /// </summary>
    public class ApplicationConfiguration : IApplicationConfiguration
    {
        public ApplicationConfiguration(IConfigurationRoot config)
        {
            Port = config.GetConfigValue<ushort>("Port");
            SecurePort = config.GetConfigValue<ushort>("SecurePort");
            BindAddresses = string.IsNullOrWhiteSpace(config["BindAddresses"])
                ? new List<IPAddress>()
                : config.GetConfigValue<string>("BindAddresses", ',').Select(a => IPAddress.Parse(a.Trim())).ToList();
            BandwidthLimit = config.GetConfigValue<long>("BandwidthLimit");
            ConnectionMethod = (SocketConnectionMethod)Enum.Parse(typeof(SocketConnectionMethod), config.GetConfigValue<string>("ConnectionMethod"), true);
            LogDebug = config.GetConfigValue<bool>("LogDebug");
            MinimumCacheStoreSize = config.GetConfigValue<long>("MinimumCacheStoreSize");
        }

        public ushort Port { get; }
        public ushort SecurePort { get; }
        public List<IPAddress> BindAddresses { get; }
        public long BandwidthLimit { get; }
        public SocketConnectionMethod ConnectionMethod { get; }
        public bool LogDebug { get; }
        public long MinimumCacheStoreSize { get; }
    }
}
