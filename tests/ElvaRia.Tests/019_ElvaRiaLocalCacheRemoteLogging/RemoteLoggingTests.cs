using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.LocalCache.ApiClient.Contracts;
using ElvaRia.LocalCache.Common.Data;
using ElvaRia.LocalCache.Common.Device;
using ElvaRia.LocalCache.RemoteLogging;
using ElvaRia.LocalCache.RemoteLogging.Alerts;
using ElvaRia.LocalCache.RemoteLogging.SerilogSink;
using ElvaRia.Tests.LocalCacheApi;
using Serilog;
using Serilog.Events;
using Serilog.Parsing;
using Xunit;

namespace ElvaRia.Tests.LocalCacheRemoteLogging
{
    public class RemoteLoggingTests
    {
        private sealed class Sink : RemoteLoggingSink
        {
            public Sink(ILocalCacheApiClient apiClient, IDeviceStore deviceStore) : base(apiClient, deviceStore, 25, null) { }
            public Task Emit(params LogEvent[] events) => EmitBatchAsync(events);
        }

        private sealed class OddValue : LogEventPropertyValue
        {
            public override void Render(TextWriter output, string format = null, IFormatProvider formatProvider = null) => output.Write("odd");
        }

        private static DeviceStore Store(CloudFixture f, bool registered)
        {
            var store = new DeviceStore(new LiteDbObjectStore(f.Db));
            if (registered)
                store.SetDevice("Cache A", f.Cloud.RegisterDevice("Cache A").Token);
            return store;
        }

        private static LogEvent Event(LogEventPropertyValue value) =>
            new LogEvent(DateTimeOffset.Now, LogEventLevel.Error, null, new MessageTemplateParser().Parse("{X}"), new[] { new LogEventProperty("X", value) });

        [Fact]
        public void ErrorsLoggedAsTheServiceSetsItUpReachTheCloud()
        {
            using (var f = new CloudFixture())
            {
                var store = Store(f, true);
                var device = f.Cloud.Devices[store.GetDevice().DeviceToken];
                using (var log = new LoggerConfiguration().MinimumLevel.Verbose()
                    .WriteTo.RemoteLogging(f.Client, store, LogEventLevel.Error, 25, TimeSpan.FromMilliseconds(200)).CreateLogger())
                {
                    log.Warning("Disk low");
                    log.Error("Disk {@Disk} failed", new { Name = "D", Sizes = new[] { 1, 2 } });
                    log.Fatal(new IOException("gone"), "Cache lost");
                    Assert.True(SpinWait.SpinUntil(() => device.Errors.Count >= 2, 10000));
                }
                using (var log = new LoggerConfiguration().MinimumLevel.Verbose().WriteTo.RemoteLogging(f.Client, store).CreateLogger())
                    log.Verbose("Trace line");

                var errors = device.Errors.ToList();
                Assert.Equal(new[] { 4, 5, 0 }, errors.Select(e => (int)e["Level"]));
                Assert.Equal("Disk {@Disk} failed", (string)errors[0]["MessageTemplate"]);
                Assert.Equal("D", (string)errors[0]["Properties"]["Disk"]["Name"]);
                Assert.Equal(new[] { 1, 2 }, errors[0]["Properties"]["Disk"]["Sizes"].Select(v => (int)v));
                Assert.Contains("gone", (string)errors[1]["Exception"]);
            }
        }

        [Fact]
        public async Task NoDeviceDropsTheBatchAndAnOddValueFailsIt()
        {
            using (var f = new CloudFixture())
            {
                using (var sink = new Sink(f.Client, Store(f, false)))
                    await sink.Emit(Event(new ScalarValue(1)));
                Assert.Empty(f.Cloud.ApiRequests);

                using (var sink = new Sink(f.Client, Store(f, true)))
                    await Assert.ThrowsAsync<RemoteLoggingSinkException>(() => sink.Emit(Event(new OddValue())));
                Assert.Empty(f.Cloud.ApiRequests);
            }
        }

        [Fact]
        public async Task EachAlertMethodPostsOneAlertWithItsStatus()
        {
            using (var f = new CloudFixture())
            {
                var store = Store(f, true);
                var alerts = new AlertReporter(f.Client, store);

                Assert.True(await alerts.ReportError("disk", "D", "failed"));
                Assert.True(await alerts.ReportWarning("disk", "D", "low"));
                Assert.True(await alerts.ReportAlertResolved("disk", "D", "ok"));

                var posted = f.Cloud.Devices[store.GetDevice().DeviceToken].Alerts.ToList();
                Assert.Equal(new[] { 2, 1, 3 }, posted.Select(a => (int)a["Status"]));
                Assert.Equal(new[] { "failed", "low", "ok" }, posted.Select(a => (string)a["Description"]));
                Assert.Equal(3, f.Cloud.ApiRequests.Count);
            }
        }
    }
}
