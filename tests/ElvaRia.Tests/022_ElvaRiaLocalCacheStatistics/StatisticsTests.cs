using System;
using System.Collections.Concurrent;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Statistics;
using ElvaRia.LocalCache.Statistics.Abstractions;
using ElvaRia.LocalCache.Statistics.Implementations.AppMetrics;
using Microsoft.Extensions.DependencyInjection;
using Newtonsoft.Json.Linq;
using Xunit;

namespace ElvaRia.Tests.LocalCacheStatistics
{
    public class StatisticsTests
    {
        private class TestReporter : IStatisticsReporter
        {
            public readonly BlockingCollection<string> Reports = new BlockingCollection<string>();
            public TimeSpan ReportInterval => TimeSpan.FromMilliseconds(50);
            public Task<bool> ReportAsync(string json)
            {
                Reports.Add(json);
                return Task.FromResult(true);
            }
        }

        private static IServiceProvider Build(TestReporter reporter = null)
        {
            var services = new ServiceCollection();
            if (reporter != null)
                services.AddSingleton<IStatisticsReporter>(reporter);
            services.AddAppMetrics();
            return services.BuildServiceProvider();
        }

        private static JToken Metric(string json, string context, string kind, string name)
        {
            var ctx = JObject.Parse(json)["contexts"].First(c => (string)c["context"] == context);
            return ctx[kind].First(m => (string)m["name"] == name);
        }

        [Fact]
        public async Task GaugeDelegateAndCounterAppearInOutputUnderTheirContext()
        {
            var provider = Build();
            var store = provider.GetRequiredService<IStatisticsLogger>().CreateContext("Store");
            double objects = 3;
            store.CreateGauge("Objects").Set(() => objects);
            store.CreateGauge("Storage Used", Unit.Bytes).Set(1024);
            var evictions = store.CreateCounter("Evictions");
            evictions.Increment();
            evictions.Increment(4);
            evictions.Decrement();
            objects = 7;

            var json = await provider.GetRequiredService<IStatisticsOutputGenerator>().GetOutput();

            Assert.Equal(7.0, (double)Metric(json, "Store", "gauges", "Objects")["value"]);
            Assert.Equal("B", (string)Metric(json, "Store", "gauges", "Storage Used")["unit"]);
            Assert.Equal(4, (long)Metric(json, "Store", "counters", "Evictions")["count"]);
        }

        [Fact]
        public async Task CounterCountsPerItemAndMeterMarks()
        {
            var provider = Build();
            var context = provider.GetRequiredService<IStatisticsLogger>().CreateContext<StatisticsTests>();
            var sent = context.CreateCounter("Messages Sent", Unit.Count);
            sent.Increment("auth");
            sent.Increment("auth");
            sent.Increment("stats");
            sent.Decrement("stats");
            var read = context.CreateMeter("Bytes Read", Unit.Bytes);
            read.Mark();
            read.Mark(99);

            var json = await provider.GetRequiredService<IStatisticsOutputGenerator>().GetOutput();

            var counter = Metric(json, nameof(StatisticsTests), "counters", "Messages Sent");
            Assert.Equal("Count", (string)counter["unit"]);
            Assert.Equal(2, (long)counter["items"].First(i => (string)i["item"] == "auth")["count"]);
            Assert.Equal(0, (long)counter["items"].First(i => (string)i["item"] == "stats")["count"]);
            Assert.Equal(100, (long)Metric(json, nameof(StatisticsTests), "meters", "Bytes Read")["count"]);
        }

        [Fact]
        public async Task StartReportingSendsEveryIntervalUntilCancelled()
        {
            var reporter = new TestReporter();
            var provider = Build(reporter);
            provider.GetRequiredService<IStatisticsLogger>().Global.CreateGauge("Uptime", Unit.Seconds).Set(() => 42);
            var cts = new CancellationTokenSource();

            var reporting = provider.StartReporting(cts.Token);

            Assert.True(reporter.Reports.TryTake(out var first, 5000));
            Assert.True(reporter.Reports.TryTake(out _, 5000));
            Assert.Equal(42.0, (double)Metric(first, "Global", "gauges", "Uptime")["value"]);
            cts.Cancel();
            Assert.Same(reporting, await Task.WhenAny(reporting, Task.Delay(5000)));
            while (reporter.Reports.TryTake(out _)) { }
            await Task.Delay(200);
            Assert.Empty(reporter.Reports);
        }
    }
}
