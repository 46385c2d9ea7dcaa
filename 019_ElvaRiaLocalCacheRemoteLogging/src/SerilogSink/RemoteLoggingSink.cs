/*
 * Serilog batching sink that forwards log events to the Local Cache API as device errors. The base
 * class groups events into batches, and EmitBatchAsync sends each batch for the current device.
 * Map turns each event into a DeviceError, using FormatValue for its properties and MapLogLevel
 * for its level.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using ElvaRia.LocalCache.ApiClient.Contracts;
using ElvaRia.LocalCache.ApiClient.Models;
using ElvaRia.LocalCache.Common.Device;
using Serilog.Debugging;
using Serilog.Events;
using Serilog.Sinks.PeriodicBatching;

namespace ElvaRia.LocalCache.RemoteLogging.SerilogSink
{
    public partial class RemoteLoggingSink : PeriodicBatchingSink
    {
        /// <summary>
        /// Default interval of 30 seconds between batch sends, and the default cap of 25 events per
        /// batch used by the configuration extension.
        /// </summary>
        public static readonly TimeSpan DefaultPeriod = TimeSpan.FromSeconds(30);
        public const int DefaultBatchPostingLimit = 25;

        private readonly ILocalCacheApiClient _apiClient;
        private readonly IDeviceStore _deviceStore;

        protected override async Task EmitBatchAsync(IEnumerable<LogEvent> events)
        {
            try
            {
                // If no device is registered, the method returns without throwing, so this batch
                // is not sent and is not reported as failed.
                if (!_deviceStore.HasDevice)
                {
                    SelfLog.WriteLine("Cannot send error log. Device required");
                    return;
                }

                var device = _deviceStore.GetDevice();

                // Map is evaluated before this call, inside the try, so a conversion exception is
                // caught and logged like a send failure.
                await _apiClient
                    .ReportDeviceErrors(device, Map(events))
                    .ConfigureAwait(false);
            }
            catch (Exception ex)
            {
                SelfLog.WriteLine("Exception thrown while sending events to the Local Cache API", ex);
                // Rethrows after writing to Serilog's self-log, so the failure reaches the
                // batching base class instead of being swallowed.
                throw;
            }
        }

        /// <summary>
        /// Skips null events. ToList builds the full batch at once, so any exception from
        /// FormatValue or MapLogLevel is raised here.
        /// </summary>
        private static IEnumerable<DeviceError> Map(IEnumerable<LogEvent> events)
        {
            return events
                .Where(evt => evt != null)
                .Select(e => new DeviceError
                {
                    Timestamp = e.Timestamp,
                    Level = MapLogLevel(e.Level),
                    MessageTemplate = e.MessageTemplate?.ToString(),
                    Properties = e.Properties.ToDictionary(k => k.Key, v => FormatValue(v.Value)),
                    Exception = e.Exception?.ToString()
                })
                .ToList();
        }

        /// <summary>
        /// Converts property values recursively into plain objects. For example, a structure with
        /// X=1 and Y=[2,3] becomes a dictionary mapping "X" to 1 and "Y" to a sequence of 2 and 3.
        /// </summary>
        private static object FormatValue(LogEventPropertyValue value)
        {
            switch (value)
            {
                case null:
                    return null;
                case StructureValue structureValue:
                    return structureValue.Properties.ToDictionary(k => k.Name, v => FormatValue(v.Value));
                case ScalarValue scaler:
                    return scaler.Value;
                case SequenceValue sequence:
                    return sequence.Elements.Select(FormatValue);
                case DictionaryValue dictionary:
                    return dictionary.Elements.ToDictionary(k => k.Key, v => FormatValue(v.Value));
                default:
                    // Any other value type aborts the mapping of the whole batch with this
                    // exception.
                    throw new RemoteLoggingSinkException($"Unknown LogEventPropertyValue '{value.GetType().FullName}'");
            }
        }

        /// <summary>
        /// Fatal becomes Critical and Verbose becomes Trace; the other four keep their names. A
        /// value outside the enum throws.
        /// </summary>
        private static LogLevel MapLogLevel(LogEventLevel slogLevel)
        {
            switch (slogLevel)
            {
                case LogEventLevel.Information:
                    return LogLevel.Information;
                case LogEventLevel.Warning:
                    return LogLevel.Warning;
                case LogEventLevel.Error:
                    return LogLevel.Error;
                case LogEventLevel.Fatal:
                    return LogLevel.Critical;
                case LogEventLevel.Debug:
                    return LogLevel.Debug;
                case LogEventLevel.Verbose:
                    return LogLevel.Trace;
                default:
                    throw new ArgumentOutOfRangeException(nameof(slogLevel), slogLevel, null);
            }
        }
    }
}
