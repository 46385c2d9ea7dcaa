using System.Collections.Generic;
using System.Threading.Tasks;
using ElvaRia.Eventer;
using ElvaRia.LocalCache.Common.Application;
using ElvaRia.LocalCache.Common.Auth;
using ElvaRia.LocalCache.Common.Auth.AuthProvider;
using ElvaRia.LocalCache.Common.Data;
using ElvaRia.LocalCache.Common.Events;
using ElvaRia.LocalCache.Common.Events.Auth;
using ElvaRia.LocalCache.Common.Http;
using ElvaRia.LocalCache.Common.Proxy;
using ElvaRia.Stubs.LocalCacheCloud;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;

namespace ElvaRia.Tests.LocalCacheCommon
{
    public class AuthProviderTests
    {
        private class RecordingEventService : IEventService
        {
            public readonly List<Event> Events = new List<Event>();
            public void FireAndForget(Event evt) => Events.Add(evt);
            public Task RaiseEventAsync(Event evt) { Events.Add(evt); return Task.CompletedTask; }
        }

        private sealed class Fixture : System.IDisposable
        {
            public readonly TempFolder Temp = new TempFolder();
            public readonly LocalCacheCloudServer Cloud = new LocalCacheCloudServer().Start();
            public readonly RecordingEventService Events = new RecordingEventService();
            public readonly LiteDbRepositoryFactory Db;
            public readonly AuthProvider Provider;

            public Fixture()
            {
                Cloud.Clients["localcache"] = "s1";
                Cloud.Clients["online"] = "s2";
                Db = new LiteDbRepositoryFactory(Temp.Path, "data.db");
                var config = new AuthProviderConfig
                {
                    AuthUrl = Cloud.BaseUrl, ClientId = "localcache", ClientSecret = "s1", RedirectUrl = "http://127.0.0.1/connect",
                    RefreshAuthClientKeys = new List<AuthClientKey> { new AuthClientKey("localcache", "s1"), new AuthClientKey("online", "s2") }
                };
                var proxies = new ProxyProvider(new LiteDbObjectStore(Db));
                var webClients = new WebClientFactory(proxies, new ApplicationInformation("LocalCache", "1.0.0"));
                Provider = new AuthProvider(config, new LiteDbObjectStore(Db), webClients, Events, NullLogger<AuthProvider>.Instance);
            }

            public void Dispose()
            {
                Cloud.Dispose();
                Db.Dispose();
                Temp.Dispose();
            }
        }

        [Fact]
        public async Task CodeIsExchangedForTokensThatTheCloudAccepts()
        {
            using (var f = new Fixture())
            {
                await f.Provider.CompleteAuthorization(f.Cloud.IssueCode("localcache"));

                Assert.True(f.Cloud.IsAccessTokenValid(await f.Provider.GetToken()));
                Assert.True(f.Cloud.IsAccessTokenValid(await f.Provider.GetPublicToken()));
                Assert.IsType<AuthenticationSuccessEvent>(Assert.Single(f.Events.Events));
            }
        }

        [Fact]
        public async Task RejectedCodeAndUnknownRefreshClientGiveNoLogin()
        {
            using (var f = new Fixture())
            {
                await Assert.ThrowsAsync<NoLoginException>(() => f.Provider.GetToken());
                await Assert.ThrowsAsync<NoLoginException>(() => f.Provider.CompleteAuthorization("not-issued"));
                await Assert.ThrowsAsync<NoLoginException>(() => f.Provider.CompleteRefreshAuthorization("stranger", f.Cloud.IssueRefreshToken("stranger")));
                Assert.Empty(f.Events.Events);
            }
        }

        [Fact]
        public async Task OnlineRefreshLoginAndExpiredTokenRefreshedOnce()
        {
            using (var f = new Fixture())
            {
                await f.Provider.CompleteRefreshAuthorization("online", f.Cloud.IssueRefreshToken("online"));
                Assert.Equal(1, f.Cloud.Grants["refresh_token"]);

                await f.Provider.SetTokens("given-access", f.Cloud.IssueRefreshToken("localcache"));
                var token = await f.Provider.GetToken();
                Assert.True(f.Cloud.IsAccessTokenValid(token));
                Assert.Equal(token, await f.Provider.GetToken());
                Assert.Equal(2, f.Cloud.Grants["refresh_token"]);
            }
        }

        [Fact]
        public async Task RefusedRefreshGivesRefreshTokenException()
        {
            using (var f = new Fixture())
            {
                await f.Provider.SetTokens("given-access", "not-issued");
                await Assert.ThrowsAsync<RefreshTokenException>(() => f.Provider.GetToken());
            }
        }
    }
}
