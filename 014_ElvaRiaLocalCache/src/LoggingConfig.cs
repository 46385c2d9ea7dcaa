/*
 * Builds one Serilog LoggerConfiguration, enriched with the application name and version, and lets
 * callers add file, console and remote sinks to it. AddLogger, which CreateLogger calls, then
 * builds a Serilog logger from that configuration and attaches it to a Microsoft ILoggerFactory.
 * Sinks added after a logger is built do not reach it, so the Configure methods must run first.
 * Serilog allows a configuration to create only one logger, so AddLogger should run once.
 */
using System;
using System.IO;
using ElvaRia.LocalCache.Common.Application;
using ElvaRia.LocalCache.ApiClient.Contracts;
using ElvaRia.LocalCache.Common.Device;
using ElvaRia.LocalCache.RemoteLogging.SerilogSink;
using Serilog;
using Serilog.Core;
using Serilog.Events;
using Serilog.Filters;
using Microsoft.Extensions.Logging;
using Serilog.Extensions.Logging;

namespace ElvaRia.LocalCache
{
    public class LoggingConfig
    {
        private readonly LoggerConfiguration _loggerConfiguration;

        public LoggingConfig(bool logDebug, IApplicationInformation applicationInformation)
        {
            _loggerConfiguration = CreateLoggerConfiguration(logDebug, applicationInformation);
        }

        private static LoggerConfiguration CreateLoggerConfiguration(bool logDebug, IApplicationInformation applicationInformation)
        {
            // Sources starting with Microsoft are held to Information in debug mode and to Warning
            // otherwise. Events from App.Metrics are dropped entirely.
            var logger = new LoggerConfiguration()
                .Enrich.FromLogContext()
                .Enrich.WithProperty("ApplicationName", applicationInformation.Name)
                .Enrich.WithProperty("ApplicationVersion", applicationInformation.Version)
                .MinimumLevel.Override("Microsoft", logDebug ? LogEventLevel.Information : LogEventLevel.Warning)
                .Filter.ByExcluding(Matching.FromSource("App.Metrics"));

            // Sets the root level. In non-debug mode, Debug events never pass the root, so no sink
            // receives them.
            if (logDebug)
            {
                logger.MinimumLevel.Debug();
            }
            else
            {
                logger.MinimumLevel.Information();
            }

            return logger;
        }

        public ILoggerFactory CreateLogger()
        {
            /* Create a logger factory. */
            var loggerFactory = new LoggerFactory();

            /* Attach the logger configuration. */
            AddLogger(loggerFactory);

            return loggerFactory;
        }

        /// <summary>
        /// With dispose set to true, disposing the factory also disposes the Serilog logger, which
        /// flushes the buffered file sink.
        /// </summary>
        public void AddLogger(ILoggerFactory loggerFactory)
        {
            /* Create a logger using the configuration. */
            Logger logger = _loggerConfiguration.CreateLogger();

            /* Add it to the logger factory. */
            loggerFactory.AddSerilog(logger, dispose: true);
        }

        public void ConfigureLogFiles(string logPath)
        {
            /* All of our logs. */
            _loggerConfiguration.WriteTo.Logger(l =>
            {
                // Writes one file per day, with {Date} replaced by that day's date, and flushes
                // the buffer every second. The sub-logger's Debug level cannot let through events
                // that the root level already dropped.
                l.WriteTo.RollingFile(
                    pathFormat: Path.Combine(logPath, "log-{Date}.txt"),
                    outputTemplate: "{Timestamp:yyyy-MM-dd HH:mm:ss.fff zzz} [{Level:u3}] {SourceContext} {RequestId,13}: {Message}{NewLine}{Exception}",
                    buffered: true,
                    flushToDiskInterval: TimeSpan.FromSeconds(1)
                );

                /* Always log debug, even if console is not in debug mode. */
                l.MinimumLevel.Debug();
            });

            /* Error logs. */
            _loggerConfiguration.WriteTo.Logger(l =>
            {
                // Only Error and Fatal are kept. For example, a Warning is below Error and is
                // excluded from this file.
                l.Filter.ByIncludingOnly(e => InLoggingRange(e, LogEventLevel.Error, LogEventLevel.Fatal))
                    .WriteTo.RollingFile(
                        pathFormat: Path.Combine(logPath, "error-{Date}.txt"),
                        outputTemplate: "{Timestamp:yyyy-MM-dd HH:mm:ss.fff zzz} [{Level:u3}] {SourceContext} {RequestId,13}: {Message}{NewLine}{Exception}"
                    );
            });
        }

        public void ConfigureConsole()
        {
            // Restricting the console to Debug does not lower the root level; the console shows
            // only what the root lets through.
            _loggerConfiguration.WriteTo.LiterateConsole(
                restrictedToMinimumLevel: LogEventLevel.Debug,
                outputTemplate: "[{Timestamp:HH:mm:ss} {Level:u3}] {Message:l}{NewLine}{Exception}"
            );
        }

        public void ConfigureRemoteLog(ILocalCacheApiClient apiClient, IDeviceStore deviceStore)
        {
            // Only Error and above go to the remote service; the sink's default batch limit is
            // passed through unchanged.
            _loggerConfiguration.WriteTo.RemoteLogging(apiClient, deviceStore, LogEventLevel.Error, RemoteLoggingSink.DefaultBatchPostingLimit);
        }

        /// <summary>
        /// Both bounds are inclusive. With min Error and max Fatal, Warning fails the first check,
        /// and Error and Fatal both pass the second.
        /// </summary>
        internal static bool InLoggingRange(LogEvent e, LogEventLevel minLevel, LogEventLevel maxLevel)
        {
            /* Too low? */
            if (e.Level < minLevel)
            {
                /* Exclude. */
                return false;
            }

            /* Include only if within range. */
            return e.Level <= maxLevel;
        }
    }
}
