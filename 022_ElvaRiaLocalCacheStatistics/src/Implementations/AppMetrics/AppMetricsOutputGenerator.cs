using System.IO;
using System.Text;
using System.Threading.Tasks;
using App.Metrics;
using App.Metrics.Formatters.Json;
using ElvaRia.LocalCache.Statistics.Abstractions;

namespace ElvaRia.LocalCache.Statistics.Implementations.AppMetrics
{
    /// <summary>
    /// Writes the current snapshot of every context as App.Metrics JSON (contexts with their
    /// gauges, counters and meters: name, unit and value).
    /// </summary>
    public class AppMetricsOutputGenerator : IStatisticsOutputGenerator
    {
        private readonly IMetrics _metrics;
        private readonly MetricsJsonOutputFormatter _formatter = new MetricsJsonOutputFormatter();

        public AppMetricsOutputGenerator(IMetrics metrics)
        {
            _metrics = metrics;
        }

        public async Task<string> GetOutput()
        {
            using (var stream = new MemoryStream())
            {
                await _formatter.WriteAsync(stream, _metrics.Snapshot.Get()).ConfigureAwait(false);
                return Encoding.UTF8.GetString(stream.ToArray());
            }
        }
    }
}
