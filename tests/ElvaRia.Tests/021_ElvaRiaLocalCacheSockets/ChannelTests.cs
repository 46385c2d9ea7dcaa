using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Net;
using System.Security.Cryptography;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Caching;
using ElvaRia.LocalCache.Common.Application;
using ElvaRia.LocalCache.Common.Config.Application;
using ElvaRia.LocalCache.Common.Config.User;
using ElvaRia.LocalCache.Common.Events.Auth;
using ElvaRia.LocalCache.Sockets.Implementations.Handler;
using ElvaRia.LocalCache.Sockets.Models.Download;
using ElvaRia.LocalCache.Sockets.Models.Enums;
using ElvaRia.Tests.LocalCacheCaching;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;

namespace ElvaRia.Tests.LocalCacheSockets
{
    /// <summary>
    /// The command channel against the cloud stand-in, over SignalR (Server-Sent Events, long polling)
    /// and over TCP (Netty), as 014's ApplicationLifetime and StatisticsReporter drive it.
    /// </summary>
    public class ChannelTests
    {
        [Theory]
        [InlineData(SocketConnectionMethod.Auto)]
        [InlineData(SocketConnectionMethod.TcpSocket)]
        public async Task ConnectsAuthenticatesAndSendsAsReady(SocketConnectionMethod method)
        {
            using (var host = new SocketsHost())
            {
                // Not ready yet: the status is queued, to be sent once the channel is ready.
                Assert.False(await host.Sender.SendDownloadStatus(7, DownloadStatus.COMPLETED, DateTimeOffset.UtcNow.AddHours(1)));
                var ready = 0;
                host.Channel.OnReadyAsync += () => { Interlocked.Increment(ref ready); return Task.CompletedTask; };

                await host.ConnectAsync(method);
                Assert.Equal(AuthResult.Ok, host.Channel.AuthError);
                Assert.True(host.HubReceived("auth\r\n" + host.DeviceToken + "\r\n" + await host.Services.GetRequiredService<ElvaRia.LocalCache.Common.Auth.IAuthProvider>().GetToken()));
                await SocketsHost.WaitFor(() => host.HubReceived("downloadstatus\r\n7\r\nCOMPLETED") && ready == 1);

                Assert.True(await host.Sender.SendLocalIp(IPAddress.Parse("192.168.1.5"), 5080, 5443));
                Assert.True(await host.Sender.SendStatistics("{}"));
                Assert.Contains(host.Cloud.HubMessages, m => m.StartsWith("setip\r\n") && m.EndsWith("\r\n192.168.1.5\r\n5080\r\n5443"));

                host.Cloud.DownloadUrls["9"] = new[] { "http://127.0.0.1/a.mp4" };
                Assert.Equal("http://127.0.0.1/a.mp4", (await host.Sender.GetDownloadLinks(9)).Urls.Single());

                // The hub goes away: the channel connects and authenticates again by itself.
                host.Cloud.DropConnections();
                await SocketsHost.WaitFor(() => host.Channel.GetCurrentStatus() != SocketConnectionStatus.Ready || ready == 2);
                await SocketsHost.WaitFor(() => host.Channel.GetCurrentStatus() == SocketConnectionStatus.Ready && ready == 2);

                // A new login while the application is enabled connects again.
                var state = host.Services.GetRequiredService<IApplicationState>();
                state.SetupComplete();
                Assert.True(state.TryEnable());
                await new AuthSuccessHandler(host.Channel, state, NullLogger<AuthSuccessHandler>.Instance).HandleEventAsync(new AuthenticationSuccessEvent());
                await SocketsHost.WaitFor(() => host.Channel.GetCurrentStatus() == SocketConnectionStatus.Ready && ready == 3);

                await host.Channel.ShutdownGracefully();
                Assert.Equal(SocketConnectionStatus.Disconnected, host.Channel.GetCurrentStatus());
                await SocketsHost.WaitFor(() => host.HubReceived("disconnect"));
            }
        }

        [Theory]
        [InlineData(SocketConnectionMethod.ServerSentEvents)]
        [InlineData(SocketConnectionMethod.TcpSocket)]
        public async Task DownloadToCacheReachesThePopulatorAndInvalidateDeletesAndAnswers(SocketConnectionMethod method)
        {
            using (var host = new SocketsHost())
            using (var server = new FileServer())
            {
                var cache = host.Services.GetRequiredService<ICacheService>();
                await cache.AddRepository(host.Temp.Combine("Cache"), 0, 1 << 20, "opfs", 16384);
                var uri = server.Add("/lesson.mp4", FileServer.Content(30000, 1));
                using (var file = (await cache.RequestFile(uri, CancellationToken.None)).Stream)
                    await file.CopyToAsync(Stream.Null);
                await host.ConnectAsync(method);

                host.Cloud.Push("downloadtocache", new { Id = 42, ExpiresOn = DateTimeOffset.UtcNow.AddDays(1), Urls = new[] { uri.ToString() } });
                await SocketsHost.WaitFor(() => host.Populator.Added.Any());
                Assert.True(host.Populator.Added.TryPeek(out var added));
                Assert.Equal((42ul, uri), (added.DownloadId, added.Uris.Single()));

                host.Cloud.Push("invalidate\r\n" + uri);
                await SocketsHost.WaitFor(() => host.HubReceived("invalidateresult\r\n" + uri + "\r\nOk"));
                Assert.Equal(uri, host.Populator.Cancelled.Single());
                Assert.False(cache.TryGetCachedObjectId(uri, out _));

                host.Cloud.Push("configuration", new Dictionary<string, string> { ["downloadWindow"] = "22:00-06:00" });
                var configuration = host.Services.GetRequiredService<IUserConfiguration>();
                await SocketsHost.WaitFor(() => configuration.ContainsKey("downloadWindow"));
            }
        }

        [Theory]
        [InlineData(SocketConnectionMethod.Auto, false)]
        [InlineData(SocketConnectionMethod.TcpSocket, false)]
        [InlineData(SocketConnectionMethod.TcpSocket, true)]
        public async Task UpdateRunsTheUpdaterAndReportsItsExitCode(SocketConnectionMethod method, bool scheduled)
        {
            using (var host = new SocketsHost())
            using (var server = new FileServer())
            {
                host.Cloud.Builds[SocketsHost.Version] = new { Id = 1, Version = SocketsHost.Version };
                var package = UpdatePackage(withUpdater: true);
                var url = server.Add("/update.zip", package);
                host.StartJobs();
                await host.ConnectAsync(method);

                // The package has no update feed, so the updater stops with UpdatePreparationFailed (-5).
                // A scheduled update waits in 018's job queue until it is due.
                var scheduleTime = scheduled ? DateTime.UtcNow.AddSeconds(2) : (DateTime?)null;
                host.Cloud.Push("update", new { Id = 2, Version = "1.1.0", FileUrl = url.ToString(), Checksum = Sha256(package), UpdateScheduleTime = scheduleTime });
                if (scheduled)
                {
                    await Task.Delay(1000);
                    Assert.Equal(0, server.GetsOf("/update.zip"));
                }

                await SocketsHost.WaitFor(() => host.HubReceived("deviceupdatestatus\r\n" + host.DeviceToken + "\r\nERROR"), 60000);
                Assert.True(host.HubReceived("deviceupdatestatus\r\n" + host.DeviceToken + "\r\nIN_PROGRESS"));
                Assert.Contains("Update preparation failed", File.ReadAllText(host.Temp.Combine("Logs", "updater.log")));
            }
        }

        [Fact]
        public async Task UpdateIsRefusedOnADowngradeAndWithoutTheUpdater()
        {
            using (var host = new SocketsHost())
            using (var server = new FileServer())
            {
                host.Cloud.Builds[SocketsHost.Version] = new { Id = 5, Version = SocketsHost.Version };
                var empty = UpdatePackage(withUpdater: false);
                var url = server.Add("/update.zip", empty);
                await host.ConnectAsync(SocketConnectionMethod.TcpSocket);

                host.Cloud.Push("update", new { Id = 4, Version = "0.9.0", FileUrl = url.ToString(), Checksum = Sha256(empty) });
                await SocketsHost.WaitFor(() => host.HubReceived("deviceupdatestatus\r\n" + host.DeviceToken + "\r\nERROR"));
                Assert.Equal(0, server.GetsOf("/update.zip"));

                host.Cloud.Push("update", new { Id = 6, Version = "1.2.0", FileUrl = url.ToString(), Checksum = Sha256(empty) });
                await SocketsHost.WaitFor(() => server.GetsOf("/update.zip") == 1);
                await Task.Delay(500);
                Assert.DoesNotContain(host.Cloud.HubMessages, m => m.EndsWith("IN_PROGRESS"));
                Assert.Single(host.Cloud.HubMessages, m => m.StartsWith("deviceupdatestatus"));
            }
        }

        /// <summary>A zip of 017's updater program (with the libraries it loads), or of a readme only, and the given files.</summary>
        internal static byte[] UpdatePackage(bool withUpdater, params (string Name, string Content)[] entries)
        {
            using (var zipBytes = new MemoryStream())
            {
                using (var zip = new ZipArchive(zipBytes, ZipArchiveMode.Create, true))
                {
                    zip.CreateEntry("readme.txt");
                    foreach (var (name, content) in entries)
                        using (var writer = new StreamWriter(zip.CreateEntry(name).Open()))
                            writer.Write(content);
                    if (withUpdater)
                    {
                        var updater = typeof(ElvaRia.LocalCache.Updater.Program).Assembly;
                        // The copies in the test's own folder: the runner may load assemblies from shadow copies.
                        var location = new Uri(updater.CodeBase).LocalPath;
                        var folder = Path.GetDirectoryName(location);
                        var files = new System.Collections.Generic.HashSet<string> { location, location + ".config" };
                        var pending = new System.Collections.Generic.Queue<System.Reflection.Assembly>(new[] { updater });
                        while (pending.Count > 0)
                        {
                            foreach (var name in pending.Dequeue().GetReferencedAssemblies())
                            {
                                var file = Path.Combine(folder, name.Name + ".dll");
                                if (File.Exists(file) && files.Add(file))
                                    pending.Enqueue(System.Reflection.Assembly.LoadFrom(file));
                            }
                        }

                        foreach (var file in files)
                            zip.CreateEntryFromFile(file, "Updater/" + Path.GetFileName(file));
                    }
                }

                return zipBytes.ToArray();
            }
        }

        internal static string Sha256(byte[] bytes)
        {
            using (var sha = SHA256.Create())
                return string.Concat(sha.ComputeHash(bytes).Select(b => b.ToString("x2")));
        }
    }
}
