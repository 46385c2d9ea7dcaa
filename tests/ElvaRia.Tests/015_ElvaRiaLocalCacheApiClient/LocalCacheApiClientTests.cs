using System;
using System.Collections.Generic;
using System.Linq;
using System.Threading.Tasks;
using ElvaRia.LocalCache.ApiClient.Models;
using ElvaRia.LocalCache.ApiClient.Models.Primitives;
using ElvaRia.LocalCache.Common.Auth;
using ElvaRia.LocalCache.Common.Device;
using ElvaRia.LocalCache.Common.Proxy;
using ElvaRia.Stubs.LocalCacheCloud;
using Xunit;

namespace ElvaRia.Tests.LocalCacheApi
{
    public class LocalCacheApiClientTests
    {
        private sealed class NoTokens : IAuthProvider
        {
            public Task<string> GetToken() => Task.FromResult<string>(null);
            public Task<string> GetPublicToken() => Task.FromResult(" ");
            public Task SetTokens(string accessToken, string refreshToken) => Task.CompletedTask;
            public Task CompleteAuthorization(string code) => Task.CompletedTask;
            public Task CompleteRefreshAuthorization(string clientId, string refreshToken) => Task.CompletedTask;
        }

        [Fact]
        public async Task RegisterDeviceReturnsTheDeviceTheCloudIssued()
        {
            using (var f = new CloudFixture())
            {
                f.Cloud.CustomerId = 42;
                var device = await f.Client.RegisterDevice(new BaseDevice { DeviceName = "Cache A" });

                var registered = f.Cloud.Devices[device.Token];
                Assert.Equal("Cache A", registered.DeviceName);
                Assert.Equal(registered.DeviceId, device.DeviceId);
                Assert.Equal(42UL, device.CustomerId);
                Assert.Equal("Cache A", device.DeviceName);
                Assert.Equal("Bearer " + await f.Auth.GetToken(), f.Cloud.ApiRequests.Single().Authorization);
            }
        }

        [Fact]
        public async Task RegisterDeviceRejectsBlankNamesAndGivesNullWhenRefused()
        {
            using (var f = new CloudFixture())
            using (var anonymous = f.NewClient(new NoTokens(), f.Cloud.BaseUrl))
            {
                await Assert.ThrowsAsync<ArgumentNullException>(() => f.Client.RegisterDevice(null));
                await Assert.ThrowsAsync<ArgumentNullException>(() => f.Client.RegisterDevice(new BaseDevice { DeviceName = " " }));

                Assert.Null(await anonymous.RegisterDevice(new BaseDevice { DeviceName = "Cache A" }));
                Assert.Null(f.Cloud.ApiRequests.Single().Authorization);
                Assert.Empty(f.Cloud.Devices);
            }
        }

        [Fact]
        public async Task ErrorsAlertsAndVersionReachTheDevice()
        {
            using (var f = new CloudFixture())
            {
                var cloudDevice = f.Cloud.RegisterDevice("Cache A");
                var device = new Device { Name = "Cache A", DeviceToken = cloudDevice.Token };

                Assert.True(await f.Client.ReportDeviceErrors(device, new List<DeviceError>
                {
                    new DeviceError { Level = LogLevel.Critical, MessageTemplate = "Disk {Name} failed", Properties = new Dictionary<string, object> { ["Name"] = "D" } }
                }));
                Assert.True(await f.Client.ReportAlerts(device, new[] { new DeviceAlert { Key = "disk", Status = DeviceAlertStatus.Warning, Target = "D", Description = "low" } }));
                Assert.True(await f.Client.ReportCurrentVersion(device, "2.5.1"));

                var error = Assert.Single(cloudDevice.Errors);
                Assert.Equal(5, (int)error["Level"]);
                Assert.Equal("D", (string)error["Properties"]["Name"]);
                var alert = Assert.Single(cloudDevice.Alerts);
                Assert.Equal(1, (int)alert["Status"]);
                Assert.Equal("disk", (string)alert["Key"]);
                Assert.Equal("2.5.1", cloudDevice.Version);
                Assert.Equal("Bearer " + await f.Auth.GetPublicToken(), f.Cloud.ApiRequests.First().Authorization);
            }
        }

        [Fact]
        public async Task ReportsThrowWithTheBodyForAnUnknownDeviceAndRejectNulls()
        {
            using (var f = new CloudFixture())
            {
                var stranger = new Device { Name = "X", DeviceToken = "not-issued" };
                var e = await Assert.ThrowsAsync<Exception>(() => f.Client.ReportAlerts(stranger, new DeviceAlert[0]));
                Assert.Contains("not_found", e.Message);
                await Assert.ThrowsAsync<Exception>(() => f.Client.ReportDeviceErrors(stranger, new DeviceError[0]));

                await Assert.ThrowsAsync<ArgumentNullException>(() => f.Client.ReportDeviceErrors(null, new DeviceError[0]));
                await Assert.ThrowsAsync<ArgumentNullException>(() => f.Client.ReportDeviceErrors(stranger, null));
                await Assert.ThrowsAsync<ArgumentNullException>(() => f.Client.ReportAlerts(stranger, null));
            }
        }

        [Fact]
        public async Task PingIsTrueOnlyForPong()
        {
            using (var f = new CloudFixture())
            using (var closed = f.NewClient(f.Auth, "http://127.0.0.1:" + LocalCacheCloudServer.FreePort()))
            {
                Assert.True(await f.Client.Ping());
                f.Cloud.Map("GET", "/v1/ping", c => LocalCacheCloudServer.Reply(c, 200, "text/plain", "PONG"));
                Assert.False(await f.Client.Ping());
                f.Cloud.Map("GET", "/v1/ping", c => LocalCacheCloudServer.Reply(c, 500, "text/plain", "pong"));
                Assert.False(await f.Client.Ping());
                Assert.False(await closed.Ping());
            }
        }

        [Fact]
        public async Task CallsGoThroughTheConfiguredProxy()
        {
            using (var f = new CloudFixture())
            using (var site = new HttpProxy.LocalSite { Body = "pong" }.Start())
            using (var proxy = new HttpProxy.HttpProxyServer().Start())
            {
                proxy.HostMap["api.cloud.example"] = site.Endpoint;
                f.Proxies.SetHttpProxy(new ProxySettings { UseProxy = true, HttpAddress = "127.0.0.1", HttpPort = proxy.Port });
                using (var client = f.NewClient(f.Auth, "http://api.cloud.example"))
                    Assert.True(await client.Ping());
                Assert.Contains("GET http://api.cloud.example/v1/ping HTTP/1.1", proxy.Requests);
            }
        }
    }
}
