using App.Metrics;
using CounterOptions = App.Metrics.Counter.CounterOptions;
using GaugeOptions = App.Metrics.Gauge.GaugeOptions;
using MeterOptions = App.Metrics.Meter.MeterOptions;
using ElvaRia.LocalCache.Statistics.Abstractions;
using ElvaRia.LocalCache.Statistics.Abstractions.Metrics;

namespace ElvaRia.LocalCache.Statistics.Implementations.AppMetrics
{
    /// <summary>
    /// Statistics logger over one App.Metrics root; each context is an App.Metrics context name.
    /// </summary>
    public class AppMetricsStatisticsLogger : IStatisticsLogger
    {
        private readonly IMetrics _metrics;

        public AppMetricsStatisticsLogger(IMetrics metrics)
        {
            _metrics = metrics;
            Global = CreateContext("Global");
        }

        public IStatisticsLoggerContext Global { get; }

        public IStatisticsLoggerContext CreateContext(string name)
        {
            return new AppMetricsStatisticsLoggerContext(_metrics, name);
        }

        public IStatisticsLoggerContext CreateContext<T>()
        {
            return CreateContext(typeof(T).Name);
        }
    }

    public class AppMetricsStatisticsLoggerContext : IStatisticsLoggerContext
    {
        private readonly IMetrics _metrics;
        private readonly string _context;

        public AppMetricsStatisticsLoggerContext(IMetrics metrics, string context)
        {
            _metrics = metrics;
            _context = context;
        }

        public IGauge CreateGauge(string name, Unit unit = Unit.None)
        {
            return new AppMetricsGauge(_metrics, new GaugeOptions { Context = _context, Name = name, MeasurementUnit = ToAppMetricsUnit(unit) });
        }

        public ICounter CreateCounter(string name, Unit unit = Unit.None)
        {
            return new AppMetricsCounter(_metrics, new CounterOptions { Context = _context, Name = name, MeasurementUnit = ToAppMetricsUnit(unit) });
        }

        public IMeter CreateMeter(string name, Unit unit = Unit.None)
        {
            return new AppMetricsMeter(_metrics, new MeterOptions { Context = _context, Name = name, MeasurementUnit = ToAppMetricsUnit(unit) });
        }

        /// <summary>
        /// Units App.Metrics names itself map to its own; Seconds and Count become custom units.
        /// </summary>
        internal static App.Metrics.Unit ToAppMetricsUnit(Unit unit)
        {
            switch (unit)
            {
                case Unit.None: return App.Metrics.Unit.None;
                case Unit.Bytes: return App.Metrics.Unit.Bytes;
                case Unit.KiloBytes: return App.Metrics.Unit.KiloBytes;
                case Unit.Requests: return App.Metrics.Unit.Requests;
                case Unit.Items: return App.Metrics.Unit.Items;
                default: return App.Metrics.Unit.Custom(unit.ToString());
            }
        }
    }
}
