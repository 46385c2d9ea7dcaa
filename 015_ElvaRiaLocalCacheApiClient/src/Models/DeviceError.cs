/*
 * Describes one logged device error sent through ReportDeviceErrors: its time, level, message
 * template with named properties, and exception text. In LogLevel, Trace shares Verbose's value 0
 * and Critical shares Fatal's value 5.
 */
using System;
using System.Collections.Generic;

namespace ElvaRia.LocalCache.ApiClient.Models
{
    public class DeviceError
    {
        public DateTimeOffset Timestamp { get; set; }

        public LogLevel Level { get; set; }

        public string MessageTemplate { get; set; }

        public Dictionary<string, object> Properties { get; set; }

        public string Exception { get; set; }
    }

    public enum LogLevel
    {
        Verbose = 0,
        Debug = 1,
        Information = 2,
        Warning = 3,
        Error = 4,
        Fatal = 5,
        Trace = Verbose,
        Critical = Fatal
    }
}
