/*
 * Declares the entry points for recording statistics: a logger supplies a global context or
 * contexts keyed by a name or a type, and each context creates gauges, counters and meters.
 */
using ElvaRia.LocalCache.Statistics.Abstractions.Metrics;

namespace ElvaRia.LocalCache.Statistics.Abstractions
{
    public interface IStatisticsLogger
    {
        IStatisticsLoggerContext Global { get; }
        IStatisticsLoggerContext CreateContext(string name);
        IStatisticsLoggerContext CreateContext<T>();
    }

    public interface IStatisticsLoggerContext
    {
        IGauge CreateGauge(string name, Unit unit = Unit.None);
        ICounter CreateCounter(string name, Unit unit = Unit.None);
        IMeter CreateMeter(string name, Unit unit = Unit.None);
    }
}
