using System;
using System.Collections.Generic;
using System.Net;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Common.Application;
using ElvaRia.LocalCache.Common.Auth.Local;
using ElvaRia.LocalCache.Common.Config.User;
using ElvaRia.LocalCache.Common.Data;
using ElvaRia.LocalCache.Common.Device;
using ElvaRia.LocalCache.Common.Hashing;
using ElvaRia.LocalCache.Common.Initializer;
using ElvaRia.LocalCache.Common.Proxy;
using Microsoft.Extensions.DependencyInjection;
using Microsoft.Extensions.Logging;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;

namespace ElvaRia.Tests.LocalCacheCommon
{
    public class StateAndStoreTests
    {
        /// <summary>The services as 014's Startup registers them, over data.db in the folder.</summary>
        private static async Task<ServiceProvider> Start(string dataPath)
        {
            var initializer = new Initializer();
            var services = new ServiceCollection();
            services.AddSingleton<ILoggerFactory>(NullLoggerFactory.Instance);
            services.AddSingleton<ILiteDbRepositoryFactory>(f => new LiteDbRepositoryFactory(dataPath, "data.db"));
            services.AddSingleton<IObjectStore, LiteDbObjectStore>();
            services.AddInitializableSingleton<IApplicationState, ApplicationState>(initializer, f =>
                new ApplicationState(f.GetService<IObjectStore>(), f.GetRequiredService<IDeviceStore>(), f.GetService<ILoggerFactory>().CreateLogger<ApplicationState>()));
            services.AddInitializableSingleton<IUserConfiguration, UserConfiguration>(initializer);
            services.AddInitializableSingleton<IDeviceStore, DeviceStore>(initializer);
            services.AddInitializableSingleton<IProxyProvider, ProxyProvider>(initializer);
            services.AddSingleton<ILocalAuthService, LocalAuthService>();
            var provider = services.BuildServiceProvider();
            await initializer.InitializeAllAsync(provider);
            return provider;
        }

        [Fact]
        public async Task ApplicationStateEnablesOnlyAfterSetupWithDeviceAndKeepsSetupAcrossRuns()
        {
            using (var temp = new TempFolder())
            {
                using (var provider = await Start(temp.Path))
                {
                    var state = provider.GetRequiredService<IApplicationState>();
                    Device enabledWith = null;
                    var disabled = false;
                    var ready = new TaskCompletionSource<bool>();
                    state.OnEnable += (s, e) => enabledWith = e.Device;
                    state.OnDisable += (s, e) => disabled = true;
                    state.OnReadyAsync += (s, e) => { ready.TrySetResult(true); return Task.CompletedTask; };

                    Assert.True(state.RequiresSetup);
                    Assert.False(state.TryEnable());
                    state.SetupComplete();
                    Assert.False(state.TryEnable());
                    provider.GetRequiredService<IDeviceStore>().SetDevice("Office", "token-1");
                    Assert.True(state.TryEnable());
                    Assert.Equal("token-1", enabledWith.DeviceToken);
                    state.Ready();
                    Assert.True(state.IsReady);
                    Assert.Same(ready.Task, await Task.WhenAny(ready.Task, Task.Delay(5000)));
                    state.Disable();
                    Assert.True(disabled);
                    Assert.False(state.IsEnabled || state.IsReady);
                }

                using (var provider = await Start(temp.Path))
                {
                    var state = provider.GetRequiredService<IApplicationState>();
                    Assert.False(state.RequiresSetup);
                    Assert.Equal("Office", provider.GetRequiredService<IDeviceStore>().GetDevice().Name);
                    Assert.True(state.TryEnable());
                }
            }
        }

        [Fact]
        public async Task UserConfigurationIsReplacedBySetAndConvertsValues()
        {
            using (var temp = new TempFolder())
            using (var provider = await Start(temp.Path))
            {
                var config = provider.GetRequiredService<IUserConfiguration>();
                config.Set(new Dictionary<string, string> { ["Old"] = "1" });
                config.Set(new Dictionary<string, string> { ["DownloadStartTime"] = "22:30:00", ["Limit"] = "512", ["Enabled"] = "true", ["Bad"] = "abc" });

                Assert.False(config.ContainsKey("Old"));
                Assert.True(config.TryGet("DownloadStartTime", out string raw));
                Assert.Equal("22:30:00", raw);
                Assert.True(config.TryGet("DownloadStartTime", out TimeSpan start));
                Assert.Equal(new TimeSpan(22, 30, 0), start);
                Assert.True(config.TryGet("Limit", out long limit));
                Assert.Equal(512, limit);
                Assert.True(config.TryGet("Enabled", out bool enabled) && enabled);
                Assert.False(config.TryGet("Bad", out int _));
                Assert.False(config.TryGet("Missing", out string _));
            }
        }

        [Fact]
        public async Task ProxyProviderStoresSettingsAndGivesAWebProxy()
        {
            using (var temp = new TempFolder())
            {
                using (var provider = await Start(temp.Path))
                {
                    var proxies = provider.GetRequiredService<IProxyProvider>();
                    Assert.False(proxies.IsProxyEnabled);
                    Assert.Null(proxies.GetHttpProxy());
                    Assert.Throws<ArgumentException>(() => proxies.SetHttpProxy(new ProxySettings { UseProxy = true, HttpAddress = "proxy.lan" }));
                    proxies.SetHttpProxy(new ProxySettings { UseProxy = true, HttpAddress = "proxy.lan", HttpPort = 3128, UseAuthentication = true, Username = "bob", Password = "pw" });
                    proxies.GetProxySettings().Password = null;
                }

                using (var provider = await Start(temp.Path))
                {
                    var proxies = provider.GetRequiredService<IProxyProvider>();
                    var proxy = (WebProxy)proxies.GetHttpProxy();
                    Assert.True(proxies.IsProxyEnabled);
                    Assert.Equal(new Uri("http://proxy.lan:3128/"), proxy.Address);
                    Assert.Equal("pw", ((NetworkCredential)proxy.Credentials).Password);
                }
            }
        }

        [Theory]
        [InlineData(false, null, 0, false, null, null)]
        [InlineData(true, "", 8080, false, null, "Proxy address is required")]
        [InlineData(true, "ftp://proxy.lan", 8080, false, null, "Proxy address is invalid")]
        [InlineData(true, "10.1.1.1", 0, false, null, "Proxy port must be between 1 and 65535")]
        [InlineData(true, "http://proxy.lan", 8080, true, " ", "Username is required")]
        [InlineData(true, "http://proxy.lan", 8080, true, "bob", null)]
        public void ProxySettingsValidation(bool useProxy, string address, int port, bool useAuthentication, string user, string expectedError)
        {
            var settings = new ProxySettings { UseProxy = useProxy, HttpAddress = address, HttpPort = port, UseAuthentication = useAuthentication, Username = user };
            Assert.Equal(expectedError == null, settings.TryValidate(out var error));
            Assert.Equal(expectedError, error);
        }

        [Fact]
        public async Task LocalAuthServiceChecksUserAndPassword()
        {
            using (var temp = new TempFolder())
            using (var provider = await Start(temp.Path))
            {
                var auth = provider.GetRequiredService<ILocalAuthService>();
                Assert.False(auth.CheckPassword("admin", "secret"));
                auth.SetUser("admin", "secret");
                Assert.True(auth.CheckPassword("admin", "secret"));
                Assert.False(auth.CheckPassword("admin", "Secret"));
                Assert.False(auth.CheckPassword("root", "secret"));
            }
        }

        [Fact]
        public async Task LocalAuthServiceStoresSaltedHashAndStillChecksStoredSha256()
        {
            using (var temp = new TempFolder())
            using (var provider = await Start(temp.Path))
            {
                var auth = provider.GetRequiredService<ILocalAuthService>();
                var store = provider.GetRequiredService<IObjectStore>();
                auth.SetUser("admin", "secret");
                var first = store.Get<LocalUser>("localuser").HashedPassword;
                auth.SetUser("admin", "secret");
                Assert.NotEqual(first, store.Get<LocalUser>("localuser").HashedPassword);
                Assert.NotEqual(HashGenerators.Sha256.Hash("secret"), first);
                Assert.True(auth.CheckPassword("admin", "secret"));

                // A user stored by the earlier form (unsalted SHA-256) still logs in.
                store.Set("localuser", new LocalUser { Username = "admin", HashedPassword = HashGenerators.Sha256.Hash("secret") });
                Assert.True(auth.CheckPassword("admin", "secret"));
                Assert.False(auth.CheckPassword("admin", "Secret"));
            }
        }
    }
}
