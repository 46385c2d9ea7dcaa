using System;
using App.Metrics;
using CounterOptions = App.Metrics.Counter.CounterOptions;
using FunctionGauge = App.Metrics.Gauge.FunctionGauge;
using GaugeOptions = App.Metrics.Gauge.GaugeOptions;
using MeterOptions = App.Metrics.Meter.MeterOptions;
using ElvaRia.LocalCache.Statistics.Abstractions.Metrics;

namespace ElvaRia.LocalCache.Statistics.Implementations.AppMetrics
{
    public class AppMetricsGauge : IGauge
    {
        private readonly IMetrics _metrics;
        private readonly GaugeOptions _options;

        public AppMetricsGauge(IMetrics metrics, GaugeOptions options)
        {
            _metrics = metrics;
            _options = options;
        }

        public void Set(double value)
        {
            _metrics.Measure.Gauge.SetValue(_options, value);
        }

        /// <summary>
        /// The delegate is read each time a snapshot is taken.
        /// </summary>
        public void Set(Func<double> valueFunc)
        {
            _metrics.Measure.Gauge.SetValue(_options, () => new FunctionGauge(valueFunc));
        }
    }

    public class AppMetricsCounter : ICounter
    {
        private readonly IMetrics _metrics;
        private readonly CounterOptions _options;

        public AppMetricsCounter(IMetrics metrics, CounterOptions options)
        {
            _metrics = metrics;
            _options = options;
        }

        public void Increment() => _metrics.Measure.Counter.Increment(_options);
        public void Increment(long value) => _metrics.Measure.Counter.Increment(_options, value);
        public void Increment(string item) => _metrics.Measure.Counter.Increment(_options, item);
        public void Decrement() => _metrics.Measure.Counter.Decrement(_options);
        public void Decrement(long value) => _metrics.Measure.Counter.Decrement(_options, value);
        public void Decrement(string item) => _metrics.Measure.Counter.Decrement(_options, item);
    }

    public class AppMetricsMeter : IMeter
    {
        private readonly IMetrics _metrics;
        private readonly MeterOptions _options;

        public AppMetricsMeter(IMetrics metrics, MeterOptions options)
        {
            _metrics = metrics;
            _options = options;
        }

        public void Mark() => _metrics.Measure.Meter.Mark(_options);
        public void Mark(long value) => _metrics.Measure.Meter.Mark(_options, value);
    }
}
