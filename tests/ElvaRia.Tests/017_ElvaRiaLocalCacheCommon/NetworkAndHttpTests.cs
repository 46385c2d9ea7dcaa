using System;
using System.Collections.Generic;
using System.Linq;
using System.Net;
using System.Net.Http;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Common.Application;
using ElvaRia.LocalCache.Common.Config.Application;
using ElvaRia.LocalCache.Common.Config.Internal;
using ElvaRia.LocalCache.Common.Data;
using ElvaRia.LocalCache.Common.HealthCheck;
using ElvaRia.LocalCache.Common.Http;
using ElvaRia.LocalCache.Common.Networking;
using ElvaRia.LocalCache.Common.Proxy;
using ElvaRia.Stubs.LocalCacheCloud;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;

namespace ElvaRia.Tests.LocalCacheCommon
{
    public class NetworkAndHttpTests
    {
        private class Configuration : IApplicationConfiguration
        {
            public ushort Port => 5080;
            public ushort SecurePort => 5443;
            public List<IPAddress> BindAddresses { get; } = new List<IPAddress>();
            public long BandwidthLimit => 0;
            public SocketConnectionMethod ConnectionMethod => SocketConnectionMethod.Auto;
            public bool LogDebug => false;
            public long MinimumCacheStoreSize => 0;
        }

        private static WebClientFactory Clients(TempFolder temp, out ProxyProvider proxies)
        {
            proxies = new ProxyProvider(new LiteDbObjectStore(new LiteDbRepositoryFactory(temp.Path, "data.db")));
            return new WebClientFactory(proxies, new ApplicationInformation("LocalCache", "2.5.1"));
        }

        [Fact]
        public async Task WebClientSendsTheUserAgentAndReadsJson()
        {
            using (var temp = new TempFolder())
            using (var cloud = new LocalCacheCloudServer().Start())
            {
                cloud.Map("POST", "/echo", c => LocalCacheCloudServer.ReplyJson(c, 200, new Dictionary<string, string> { ["agent"] = c.Request.UserAgent, ["body"] = LocalCacheCloudServer.ReadBody(c) }));
                var request = new WebClientRequest { Resource = "echo", Method = HttpMethod.Post };
                request.AddBody(new { name = "x" });

                using (var client = Clients(temp, out _).GetClient(cloud.BaseUrl))
                {
                    var response = await client.ExecuteAsync<Dictionary<string, string>>(request);
                    Assert.Equal("ElvaRiaLocalCache/2.5.1", response.Data["agent"]);
                    Assert.Equal("{\"name\":\"x\"}", response.Data["body"]);
                }
                Assert.Throws<Exception>(() => new WebClientRequest { Method = HttpMethod.Get }.AddBody("x"));
            }
        }

        [Fact]
        public async Task HealthChecksReachSitesDirectlyAndThroughTheProxy()
        {
            using (var temp = new TempFolder())
            using (var cloud = new LocalCacheCloudServer().Start())
            using (var site = new HttpProxy.LocalSite().Start())
            using (var proxy = new HttpProxy.HttpProxyServer().Start())
            {
                proxy.HostMap["cloud.example"] = site.Endpoint;
                var config = new InternalConfiguration { Urls = { LocalCacheApi = "http://cloud.example/", Auth = cloud.BaseUrl } };
                var checks = new HealthCheckService(Clients(temp, out var proxies), config);

                Assert.Equal(new[] { "http://cloud.example/", cloud.BaseUrl }, checks.GetHealthCheckSites());
                Assert.True((await checks.RemoteResourceReachable(cloud.BaseUrl, CancellationToken.None)).Healthy);
                Assert.False((await checks.RemoteResourceReachable(cloud.BaseUrl + "/missing", CancellationToken.None)).Healthy);
                Assert.False((await checks.RemoteResourceReachable("http://127.0.0.1:" + LocalCacheCloudServer.FreePort() + "/", CancellationToken.None)).Healthy);

                var settings = new ProxySettings { UseProxy = true, HttpAddress = "127.0.0.1", HttpPort = proxy.Port };
                Assert.True((await checks.RemoteResourceReachable(settings, CancellationToken.None)).Healthy);
                Assert.Contains("GET http://cloud.example/ HTTP/1.1", proxy.Requests);

                proxies.SetHttpProxy(settings);
                Assert.True((await checks.RemoteResourceReachable("http://cloud.example/", CancellationToken.None)).Healthy);
            }
        }

        [Fact]
        public void DirectoryWritableCheck()
        {
            using (var temp = new TempFolder())
            {
                var checks = new HealthCheckService(null, new InternalConfiguration());
                Assert.True(checks.CheckDirectoryWritable(temp.Path).Healthy);
                Assert.Empty(System.IO.Directory.GetFiles(temp.Path));
                Assert.False(checks.CheckDirectoryWritable(temp.Combine("missing")).Healthy);
            }
        }

        [Fact]
        public void NetworkingUsesTheBindAddressAndPortsThrowUntilSet()
        {
            var config = new Configuration();
            config.BindAddresses.Add(IPAddress.Parse("::1"));
            config.BindAddresses.Add(IPAddress.Parse("192.168.7.20"));
            var networking = new NetworkingService(NullLogger<NetworkingService>.Instance, config);

            Assert.Equal(IPAddress.Parse("192.168.7.20"), networking.CurrentIpAddress);
            Assert.Throws<InvalidOperationException>(() => networking.Port);
            networking.Port = 5080;
            Assert.Equal(5080, networking.Port);
            Assert.Throws<InvalidOperationException>(() => networking.SecurePort);
        }

        [Fact]
        public void NetworkingPicksAnIpv4AddressOfAnInterfaceWithAGateway()
        {
            var networking = new NetworkingService(NullLogger<NetworkingService>.Instance, new Configuration());
            var candidates = System.Net.NetworkInformation.NetworkInterface.GetAllNetworkInterfaces()
                .Where(i => i.GetIPProperties().GatewayAddresses.Any())
                .SelectMany(i => i.GetIPProperties().UnicastAddresses.Select(a => a.Address))
                .Where(a => a.AddressFamily == System.Net.Sockets.AddressFamily.InterNetwork)
                .ToList();
            if (networking.CurrentIpAddress == null)
                Assert.Empty(candidates);
            else
                Assert.Contains(networking.CurrentIpAddress, candidates);
        }
    }
}
