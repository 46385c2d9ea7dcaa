/*
 * Reports a JSON string asynchronously, returning a bool, and exposes a reporting interval.
 */
using System;
using System.Threading.Tasks;

namespace ElvaRia.LocalCache.Statistics.Abstractions
{
    public interface IStatisticsReporter
    {
        Task<bool> ReportAsync(string json);
        TimeSpan  ReportInterval { get; }
    }
}
