using System;
using System.Collections.Generic;
using System.Linq;
using System.Security.Claims;
using System.Threading.Tasks;
using ElvaRia.LocalCache;
using ElvaRia.LocalCache.Common.Config.User;
using ElvaRia.LocalCache.JobProcessorFilters;
using ElvaRia.LocalCache.Utils;
using Microsoft.AspNetCore.Authorization;
using Microsoft.AspNetCore.Hosting.Internal;
using Microsoft.Extensions.Configuration;
using Microsoft.Extensions.Logging.Abstractions;
using Serilog.Events;
using Serilog.Parsing;
using Xunit;

namespace ElvaRia.Tests.LocalCacheService
{
    /// <summary>The rules the service's jobs rest on: download window, log levels, settings, CORS origin, setup gating.</summary>
    public class LocalCacheServiceRulesTests
    {
        private sealed class UserSettings : IUserConfiguration
        {
            public readonly Dictionary<string, string> Values = new Dictionary<string, string>();
            public bool TryGet<T>(string key, out T value)
            {
                var found = Values.TryGetValue(key, out var text);
                value = found ? (T)(object)text : default(T);
                return found;
            }
            public bool ContainsKey(string key) => Values.ContainsKey(key);
            public void Set(IEnumerable<KeyValuePair<string, string>> items) { }
        }

        private static string TimeOfDay(int minutesFromNow) =>
            TimeSpan.FromMinutes(((int)DateTimeOffset.Now.TimeOfDay.TotalMinutes + minutesFromNow + 2 * 1440) % 1440).ToString("c");

        [Fact]
        public void DownloadWindowIsOpenWhenUnsetOrUnreadableAndMayCrossMidnight()
        {
            var settings = new UserSettings();
            var filter = new DownloadTimeFilter(settings, NullLogger<DownloadTimeFilter>.Instance);
            Assert.True(filter.ShouldRun());
            settings.Values["DownloadStartTime"] = "late";
            settings.Values["DownloadEndTime"] = "06:00:00";
            Assert.True(filter.ShouldRun());

            // From an hour ago until two hours ago the next day: open now.
            settings.Values["DownloadStartTime"] = TimeOfDay(-60);
            settings.Values["DownloadEndTime"] = TimeOfDay(-120);
            Assert.True(filter.ShouldRun());
            // From in an hour until an hour ago the next day: closed now.
            settings.Values["DownloadStartTime"] = TimeOfDay(60);
            settings.Values["DownloadEndTime"] = TimeOfDay(-60);
            Assert.False(filter.ShouldRun());
        }

        [Fact]
        public void OnlyErrorAndFatalAreInTheErrorLogRange()
        {
            LogEvent At(LogEventLevel level) => new LogEvent(DateTimeOffset.Now, level, null, new MessageTemplateParser().Parse("x"), new LogEventProperty[0]);
            Assert.Equal(new[] { false, true, true },
                new[] { LogEventLevel.Warning, LogEventLevel.Error, LogEventLevel.Fatal }.Select(l => LoggingConfig.InLoggingRange(At(l), LogEventLevel.Error, LogEventLevel.Fatal)));
        }

        [Fact]
        public void TheAuthOriginDropsThePathAndTheDefaultPorts()
        {
            Assert.Equal("https://vendortv.example", Startup.GetWithoutPath("https://vendortv.example/local-cache/connect"));
            Assert.Equal("http://vendortv.example", Startup.GetWithoutPath("http://vendortv.example:80/connect"));
            Assert.Equal("http://127.0.0.1:9", Startup.GetWithoutPath("http://127.0.0.1:9/connect"));
        }

        [Fact]
        public void TheInternalConfigurationStopsAtTheAbsentHiddenResources()
        {
            var error = Assert.Throws<ArgumentNullException>(() => Config.Get(new HostingEnvironment { EnvironmentName = "Development" }));
            Assert.Contains("Failed to get embedded resource from Data/", error.Message);
        }

        [Fact]
        public void SettingsAreRequiredAndListsDropBlanks()
        {
            var settings = new ConfigurationBuilder().AddInMemoryCollection(new Dictionary<string, string>
            {
                ["Port"] = "5080", ["SecurePort"] = "5443", ["BindAddresses"] = "127.0.0.1,, 10.0.0.2", ["BandwidthLimit"] = "0",
                ["ConnectionMethod"] = "tcpsocket", ["LogDebug"] = "true", ["MinimumCacheStoreSize"] = " "
            }).Build();

            Assert.Throws<Exception>(() => settings.GetConfigValue<int>("Ports", ','));
            Assert.Equal(new[] { "127.0.0.1", " 10.0.0.2" }, settings.GetConfigValue<string>("BindAddresses", ','));
            Assert.Equal("Missing config value", Assert.Throws<Exception>(() => settings.GetConfigValue<long>("MinimumCacheStoreSize")).Message);
            Assert.Throws<Exception>(() => new ApplicationConfiguration(settings));

            settings["MinimumCacheStoreSize"] = "1073741824";
            var configuration = new ApplicationConfiguration(settings);
            Assert.Equal(new[] { "127.0.0.1", "10.0.0.2" }, configuration.BindAddresses.Select(a => a.ToString()));
            Assert.Equal(ElvaRia.LocalCache.Common.Config.Application.SocketConnectionMethod.TcpSocket, configuration.ConnectionMethod);
        }

        [Fact]
        public async Task PagesAllowedBeforeSetupCloseAfterItToAllButTheAdmin()
        {
            using (var host = new LocalCacheHost())
            {
                var authorization = host.Get<IAuthorizationService>();
                var anonymous = new ClaimsPrincipal(new ClaimsIdentity());
                var admin = new ClaimsPrincipal(new ClaimsIdentity(new[] { new Claim(ClaimTypes.Name, "admin") }, "login"));
                async Task<bool[]> Allowed(ClaimsPrincipal user) => new[]
                {
                    (await authorization.AuthorizeAsync(user, "AllowBeforeSetup")).Succeeded,
                    (await authorization.AuthorizeAsync(user, "DisallowBeforeSetup")).Succeeded
                };

                Assert.Equal(new[] { true, false }, await Allowed(anonymous));
                host.State.SetupComplete();
                Assert.Equal(new[] { false, false }, await Allowed(anonymous));
                Assert.Equal(new[] { true, true }, await Allowed(admin));
            }
        }
    }
}
