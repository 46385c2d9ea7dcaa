using System;
using ElvaRia.LocalCache.ApiClient;
using ElvaRia.LocalCache.Common.Application;
using ElvaRia.LocalCache.Common.Auth;
using ElvaRia.LocalCache.Common.Auth.AuthProvider;
using ElvaRia.LocalCache.Common.Data;
using ElvaRia.LocalCache.Common.Events;
using ElvaRia.LocalCache.Common.Http;
using ElvaRia.LocalCache.Common.Proxy;
using ElvaRia.Stubs.LocalCacheCloud;
using ElvaRia.Tests.LocalCacheCommon;
using Microsoft.Extensions.Logging.Abstractions;

namespace ElvaRia.Tests.LocalCacheApi
{
    /// <summary>
    /// The cloud stand-in with the LocalCache service's own auth and proxy providers (as 014's Startup joins them)
    /// and a LocalCacheApiClient on them.
    /// </summary>
    public sealed class CloudFixture : IDisposable
    {
        public readonly TempFolder Temp = new TempFolder();
        public readonly LocalCacheCloudServer Cloud = new LocalCacheCloudServer().Start();
        public readonly LiteDbRepositoryFactory Db;
        public readonly ProxyProvider Proxies;
        public readonly AuthProvider Auth;
        public readonly LocalCacheApiClient Client;

        public CloudFixture()
        {
            Cloud.Clients["localcache"] = "s1";
            Db = new LiteDbRepositoryFactory(Temp.Path, "data.db");
            Proxies = new ProxyProvider(new LiteDbObjectStore(Db));
            var config = new AuthProviderConfig { AuthUrl = Cloud.BaseUrl, ClientId = "localcache", ClientSecret = "s1", RedirectUrl = "http://127.0.0.1/connect" };
            Auth = new AuthProvider(config, new LiteDbObjectStore(Db), new WebClientFactory(Proxies, new ApplicationInformation("LocalCache", "1.0.0")), new NoEvents(), NullLogger<AuthProvider>.Instance);
            Auth.CompleteAuthorization(Cloud.IssueCode("localcache")).GetAwaiter().GetResult();
            Client = NewClient(Auth, Cloud.BaseUrl);
        }

        public LocalCacheApiClient NewClient(IAuthProvider auth, string endpoint) =>
            new LocalCacheApiClient(auth, Proxies, NullLogger<LocalCacheApiClient>.Instance, endpoint);

        public void Dispose()
        {
            Client.Dispose();
            Cloud.Dispose();
            Db.Dispose();
            Temp.Dispose();
        }
    }
}
