using Microsoft.AspNetCore.Http.Connections;

namespace ElvaRia.LocalCache.Common.Logging.Extensions
{
    public static class LoggingExtensions
    {
        /// <summary>
        /// No transport set means the client library picks its default transports.
        /// </summary>
        public static string ToLogString(this HttpTransportType? transportType)
        {
            return transportType?.ToString() ?? "Default";
        }
    }
}
