/*
 * Adds a Serilog sink-configuration extension that creates a RemoteLoggingSink and registers it.
 * The batch limit and period go to the sink's constructor unchanged, and a null period is passed
 * through as null. The level filter is handed to Serilog's Sink call. By default that filter is
 * LevelAlias.Minimum, so events of every level reach the sink.
 */
using System;
using ElvaRia.LocalCache.ApiClient.Contracts;
using ElvaRia.LocalCache.Common.Device;
using Serilog;
using Serilog.Configuration;
using Serilog.Events;

namespace ElvaRia.LocalCache.RemoteLogging.SerilogSink
{
    public static class LoggerConfigurationExtensions
    {
        public static LoggerConfiguration RemoteLogging(
            this LoggerSinkConfiguration loggerConfiguration,
            ILocalCacheApiClient apiClient,
            IDeviceStore deviceStore,
            LogEventLevel restrictedToMinimumLevel = LevelAlias.Minimum,
            int batchPostingLimit = RemoteLoggingSink.DefaultBatchPostingLimit,
            TimeSpan? period = null)
        {
            // Fails early on a missing configuration; the API client and device store are not
            // checked here.
            if (loggerConfiguration == null) throw new ArgumentNullException(nameof(loggerConfiguration));

            return loggerConfiguration.Sink(
                new RemoteLoggingSink(apiClient, deviceStore, batchPostingLimit, period),
                restrictedToMinimumLevel);
        }
    }
}
