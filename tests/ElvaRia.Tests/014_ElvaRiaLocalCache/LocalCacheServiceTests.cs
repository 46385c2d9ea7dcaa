using System;
using System.IO;
using System.Linq;
using System.Text;
using System.Threading.Tasks;
using ElvaRia.LocalCache;
using ElvaRia.LocalCache.ApiClient.Contracts;
using ElvaRia.LocalCache.Caching;
using ElvaRia.LocalCache.Common.Auth;
using ElvaRia.LocalCache.Common.Config.Application;
using ElvaRia.LocalCache.Common.Device;
using ElvaRia.LocalCache.Common.Updater;
using ElvaRia.LocalCache.Services;
using ElvaRia.LocalCache.Sockets.Abstractions;
using ElvaRia.LocalCache.Sockets.Models.Enums;
using ElvaRia.LocalCache.Statistics.Abstractions;
using ElvaRia.Tests.LocalCacheCaching;
using ElvaRia.Tests.LocalCacheSockets;
using Microsoft.Extensions.Logging;
using Xunit;

namespace ElvaRia.Tests.LocalCacheService
{
    /// <summary>
    /// The LocalCache service's jobs through its own request pipeline (Startup.Configure) and lifecycle
    /// (LocalCacheEngine, ApplicationLifetime), against the cloud stand-in and a loopback file server.
    /// </summary>
    public class LocalCacheServiceTests
    {
        [Fact]
        public async Task PingAnswersPongToAnySiteWithTheVersionAndNoCaching()
        {
            using (var host = new LocalCacheHost())
            {
                var response = await host.GetAsync("/ping", ("Origin", "http://school.example"));

                Assert.Equal("PONG", response.Text);
                Assert.Equal(Program.Information.Version, response.Headers["x-localcache-version"]);
                Assert.Contains("no-store", response.Headers["Cache-Control"].ToString());
                Assert.Equal("*", response.Headers["Access-Control-Allow-Origin"]);
            }
        }

        [Fact]
        public async Task RootGoesToSetupThenAdminAndLegacyMediaLinksToTheCache()
        {
            using (var host = new LocalCacheHost())
            {
                Assert.Equal("/setup", (await host.GetAsync("/")).Location);
                Assert.Equal("/cache?file=a.mp4", (await host.GetAsync("/Media/a.mp4")).Location);
                host.State.SetupComplete();
                Assert.Equal("/admin", (await host.GetAsync("/")).Location);
            }
        }

        [Fact]
        public async Task CacheStreamsFilesThroughTheCacheOnceEnabled()
        {
            using (var files = new FileServer())
            using (var host = new LocalCacheHost())
            {
                var content = FileServer.Content(50000, 3);
                var uri = files.Add("/lesson.mp4", content);
                var url = "/cache?file=" + Uri.EscapeDataString(uri.ToString());

                var beforeSetup = await host.GetAsync(url);
                Assert.Equal((302, uri.ToString()), (beforeSetup.Status, beforeSetup.Location));

                await host.CompleteSetupAsync();
                await host.Get<ICacheService>().AddRepository(host.Get<IApplicationPaths>().Cache, 0, 1 << 20, "opfs", 16384);
                var first = await host.GetAsync(url);
                Assert.Equal(200, first.Status);
                Assert.Equal(content, first.Body);
                var range = await host.GetAsync(url, ("Range", "bytes=100-199"));
                Assert.Equal(206, range.Status);
                Assert.Equal(content.Skip(100).Take(100), range.Body);
                Assert.Equal(1, files.GetsOf("/lesson.mp4"));

                Assert.Equal(404, (await host.GetAsync("/cache?file=" + Uri.EscapeDataString(files.BaseUrl + "/missing.mp4"))).Status);
                Assert.Equal(400, (await host.GetAsync("/cache?file=not%20a%20url")).Status);
                Assert.Equal(404, (await host.GetAsync("/cache?file=")).Status);
            }
        }

        [Fact]
        public async Task AuthCallbacksTurnCodesAndRefreshTokensIntoALogin()
        {
            using (var host = new LocalCacheHost())
            {
                var auth = host.Get<IAuthProvider>();
                var callback = await host.SendAsync("POST", "/auth/callback", "{\"code\":\"" + host.Cloud.IssueCode("localcache") + "\"}",
                    headers: new[] { ("Origin", "http://127.0.0.1:9") });
                Assert.Equal((200, "{\"success\":true}"), (callback.Status, callback.Text));
                Assert.Equal("http://127.0.0.1:9", callback.Headers["Access-Control-Allow-Origin"]);
                Assert.True(host.Cloud.IsAccessTokenValid(await auth.GetToken()));

                var online = Convert.ToBase64String(Encoding.UTF8.GetBytes(host.Cloud.IssueRefreshToken("online") + "|online"));
                Assert.Equal(200, (await host.PostJsonAsync("/auth/online-callback", "{\"code\":\"" + online + "\"}")).Status);

                var missing = await host.PostJsonAsync("/auth/callback", "{}");
                Assert.Equal((400, true), (missing.Status, missing.Text.Contains("\"errorCode\":10000")));
                var invalid = await host.PostJsonAsync("/auth/callback", "{\"code\":\"not-issued\"}");
                Assert.Equal((400, true), (invalid.Status, invalid.Text.Contains("\"errorCode\":10001")));
                Assert.Equal(400, (await host.PostJsonAsync("/auth/tokens", "{\"access_token\":\"a\"}")).Status);
                Assert.Equal(200, (await host.PostJsonAsync("/auth/tokens", "{\"access_token\":\"a\",\"refresh_token\":\"r\"}")).Status);
            }
        }

        [Theory]
        [InlineData("TcpSocket")]
        [InlineData("Auto")]
        public async Task OnceSetUpTheServiceConnectsReportsItselfAndDisconnectsOnStop(string connectionMethod)
        {
            UpdaterTaskFactory.AutoUpdateSucceed = true;
            try
            {
                using (var host = new LocalCacheHost(connectionMethod, setUp: true))
                {
                    var token = host.Get<IDeviceStore>().GetDevice().DeviceToken;
                    Assert.True(host.State.IsEnabled);

                    await LocalCacheHost.WaitFor(() => host.State.IsReady && host.Cloud.HubMessages.Any(m => m.StartsWith("deviceupdatestatus")));
                    Assert.Contains(host.Cloud.HubMessages, m => m.StartsWith("setip\r\n") && m.EndsWith("\r\n127.0.0.1\r\n5080\r\n5443"));
                    Assert.Contains("deviceupdatestatus\r\n" + token + "\r\nCOMPLETED", host.Cloud.HubMessages);
                    await LocalCacheHost.WaitFor(() => host.Cloud.Devices[token].Version == Program.Information.Version);

                    Assert.True(await host.Get<IStatisticsReporter>().ReportAsync("{\"uptime\":1}"));
                    await LocalCacheHost.WaitFor(() => host.Cloud.HubMessages.Any(m => m.StartsWith("stats\r\n") && m.EndsWith("{\"uptime\":1}")));

                    var channel = host.Get<ICommunicationService>();
                    host.Stop();
                    Assert.Equal(SocketConnectionStatus.Disconnected, channel.GetCurrentStatus());
                }
            }
            finally
            {
                UpdaterTaskFactory.AutoUpdateSucceed = null;
            }
        }

        [Fact]
        public async Task UpdateFromTheHubReplacesTheProgramFilesKeepsTheDataFoldersAndRollsAFailedOneBack()
        {
            // A relative DataPath, as appsettings.json ships it: under the common application data folder.
            var dataPath = "ElvaRia-LocalCache-" + Guid.NewGuid().ToString("N");
            try
            {
                using (var files = new FileServer())
                using (var host = new LocalCacheHost("TcpSocket", setUp: true, dataPath: dataPath))
                {
                    var paths = host.Get<IApplicationPaths>();
                    host.Temp.Write(Path.Combine("app", "ElvaRia.LocalCache.exe"), "1.0");
                    host.Temp.Write(Path.Combine("app", "old.dll"), "1.0");
                    var package = ChannelTests.UpdatePackage(true, ("ElvaRia.LocalCache.exe", "2.0"), ("Updater/AppUpdateFeed.xml", "<updateFeed />"));
                    host.Cloud.Builds[Program.Information.Version] = new { Id = 1, Version = Program.Information.Version };
                    await LocalCacheHost.WaitFor(() => host.State.IsReady);

                    host.Cloud.Push("update", new { Id = 2, Version = "2.0", FileUrl = files.Add("/update.zip", package).ToString(), Checksum = ChannelTests.Sha256(package) });

                    var log = Path.Combine(paths.Logs, "updater.log");
                    await LocalCacheHost.WaitFor(() => File.Exists(log) && File.ReadAllText(log).Contains("Updater finished with exit code 0"), 60000);
                    Assert.Equal("2.0", File.ReadAllText(host.Temp.Combine("app", "ElvaRia.LocalCache.exe")));
                    Assert.False(File.Exists(host.Temp.Combine("app", "old.dll")));
                    Assert.True(File.Exists(Path.Combine(paths.Data, "data.db")));
                    Assert.All(paths.GetAllPaths(), path => Assert.True(Directory.Exists(path)));
                    Assert.Equal("1.0", File.ReadAllText(Path.Combine(paths.Backup, "old.dll")));

                    // A file "lib" in the install folder stops the copy of lib/plugin.dll: the backup comes back.
                    host.Temp.Write(Path.Combine("app", "lib"), "");
                    package = ChannelTests.UpdatePackage(true, ("ElvaRia.LocalCache.exe", "3.0"), ("lib/plugin.dll", "3.0"), ("Updater/AppUpdateFeed.xml", "<updateFeed />"));
                    host.Cloud.Push("update", new { Id = 3, Version = "3.0", FileUrl = files.Add("/update3.zip", package).ToString(), Checksum = ChannelTests.Sha256(package) });
                    await LocalCacheHost.WaitFor(() => File.ReadAllText(log).Contains("Updater finished with exit code " + UpdaterConstants.ExitCode.AppUpdateFailed), 60000);
                    Assert.Equal("2.0", File.ReadAllText(host.Temp.Combine("app", "ElvaRia.LocalCache.exe")));
                }
            }
            finally
            {
                Directory.Delete(Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), dataPath), true);
            }
        }

        [Fact]
        public async Task StatsShowTheProcessGaugesAndAreNotSentBeforeReady()
        {
            using (var host = new LocalCacheHost())
            {
                var stats = await host.GetAsync("/stats");
                Assert.Contains("\"Uptime\"", stats.Text);
                Assert.Contains("\"Memory Usage Physical\"", stats.Text);
                Assert.False(await host.Get<IStatisticsReporter>().ReportAsync("{}"));
            }
        }

        [Fact]
        public async Task DownloadToCacheFillsTheCacheInTheDownloadQueueAndReportsToTheCloud()
        {
            using (var files = new FileServer())
            using (var host = new LocalCacheHost("TcpSocket", setUp: true))
            {
                var content = FileServer.Content(40000, 5);
                var uri = files.Add("/course.mp4", content);
                var cache = host.Get<ICacheService>();
                await cache.AddRepository(host.Get<IApplicationPaths>().Cache, 0, 1 << 20, "opfs", 16384);
                await LocalCacheHost.WaitFor(() => host.State.IsReady);

                host.Cloud.Push("downloadtocache", new { Id = 42, ExpiresOn = DateTimeOffset.UtcNow.AddDays(1), Urls = new[] { uri.ToString() } });
                host.Cloud.Push("downloadtocache", new { Id = 43, ExpiresOn = DateTimeOffset.UtcNow.AddDays(-1), Urls = new[] { uri.ToString() } });

                await LocalCacheHost.WaitFor(() => host.Cloud.HubMessages.Contains("downloadstatus\r\n42\r\nCOMPLETED")
                    && host.Cloud.HubMessages.Contains("downloadstatus\r\n43\r\nEXPIRED"));
                Assert.Contains("downloadprogress\r\n42\r\n100", host.Cloud.HubMessages);
                Assert.True(cache.TryGetCachedObjectId(uri, out _));
                Assert.Equal(content, (await host.GetAsync("/cache?file=" + Uri.EscapeDataString(uri.ToString()))).Body);
                Assert.Equal(1, files.GetsOf("/course.mp4"));
                Assert.False(await host.Get<CachePopulatorService>().CancelDownloadAsync(uri));
            }
        }

        [Fact]
        public async Task LogsGoToTheLogFilesTheErrorFileAndTheCloud()
        {
            using (var host = new LocalCacheHost())
            {
                var token = host.AddDevice();
                var logs = host.Temp.Combine("logs");
                var logging = new LoggingConfig(false, Program.Information);
                logging.ConfigureLogFiles(logs);
                logging.ConfigureRemoteLog(host.Get<ILocalCacheApiClient>(), host.Get<IDeviceStore>());
                using (var factory = logging.CreateLogger())
                {
                    var logger = factory.CreateLogger("Tests");
                    logger.LogInformation("Cache ready");
                    logger.LogError("Disk failed");
                    await LocalCacheHost.WaitFor(() => host.Cloud.Devices[token].Errors.Count == 1);
                }

                var day = DateTime.Now.ToString("yyyyMMdd");
                var all = File.ReadAllText(Path.Combine(logs, "log-" + day + ".txt"));
                var errors = File.ReadAllText(Path.Combine(logs, "error-" + day + ".txt"));
                Assert.Contains("Cache ready", all);
                Assert.Contains("Disk failed", all);
                Assert.DoesNotContain("Cache ready", errors);
                Assert.Contains("[ERR] Tests", errors);
            }
        }
    }
}
