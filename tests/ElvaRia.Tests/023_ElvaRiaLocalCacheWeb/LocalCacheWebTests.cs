using System;
using System.IO;
using System.Linq;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Common.Config.Application;
using ElvaRia.LocalCache.Common.Device;
using ElvaRia.LocalCache.Sockets.Models.Enums;
using ElvaRia.LocalCache.Web.Models.Responses;
using ElvaRia.Tests.LocalCacheService;
using HttpProxy;
using Xunit;

namespace ElvaRia.Tests.LocalCacheWeb
{
    /// <summary>
    /// The setup wizard, admin pages and JSON API of the LocalCache service (023, with 057's proxy form) through
    /// the service's pipeline, against the cloud stand-in and temp folders.
    /// </summary>
    public class LocalCacheWebTests
    {
        private const string Json = "application/json";

        [Fact]
        public async Task SetupRunsFromTheWizardToTheAdminPages()
        {
            using (var host = new LocalCacheHost())
            {
                Assert.Contains("<h1>ElvaRia Local Cache Setup</h1>", (await host.GetAsync("/setup")).Text);
                Assert.Equal("/setup/credentials", (await host.GetAsync("/setup/start")).Location);
                foreach (var (path, title) in new[] { ("/setup/credentials", "Set admin credentials"), ("/setup/device-name", "Set up device"), ("/setup/storage-location", "Add storage location") })
                    Assert.Contains("<h1>" + title + "</h1>", (await host.GetAsync(path)).Text);
                var proxyPage = (await host.GetAsync("/setup/proxy")).Text;
                Assert.Contains("<div id=\"settings\" style=\"display: none;\" class=\"white-container\">", proxyPage);
                Assert.Contains("Proxy server requires password", proxyPage);
                Assert.Equal("/setup", (await host.GetAsync("/admin")).Location);

                Assert.Equal(200, (await host.PostJsonAsync("/api/setup/admin-user", "{\"Username\":\"admin\",\"Password\":\"pw\"}")).Status);
                Assert.StartsWith("cvlocalcache.admin=", host.Cookie);
                Assert.Equal(200, (await host.PostJsonAsync("/auth/callback", "{\"code\":\"" + host.Cloud.IssueCode("localcache") + "\"}")).Status);
                Assert.Equal(200, (await host.PostJsonAsync("/api/setup/device", "{\"Name\":\"Library cache\"}")).Status);
                var device = host.Cloud.Devices.Values.Single();
                Assert.Equal(("Library cache", device.Token), (device.DeviceName, host.Get<IDeviceStore>().GetDevice().DeviceToken));
                Assert.Equal(200, (await host.PostJsonAsync("/api/stores", "{\"Path\":\"" + host.Get<IApplicationPaths>().Cache + "\",\"MaxSize\":1048576}")).Status);
                Assert.Equal(200, (await host.PostJsonAsync("/api/setup", "{}")).Status);
                Assert.Equal((false, true), (host.State.RequiresSetup, host.State.IsEnabled));

                host.Cookie = null;
                Assert.EndsWith("/admin/login?ReturnUrl=%2Fadmin", (await host.GetAsync("/admin")).Location);
                Assert.Contains("Invalid Username and/or Password", (await host.SendAsync("POST", "/admin/login", form: "username=admin&password=wrong")).Text);
                Assert.Equal("/admin", (await host.SendAsync("POST", "/admin/login", form: "username=admin&password=pw")).Location);
                Assert.Contains("<h1>Overview</h1>", (await host.GetAsync("/admin")).Text);
            }
        }

        [Fact]
        public async Task EveryAdminPageShowsItsViewUntilLogout()
        {
            using (var host = new LocalCacheHost())
            {
                await host.CompleteSetupAsync();
                Assert.Contains("<h1>Create new cache folder</h1>", (await host.GetAsync("/admin/add-storage")).Text);
                var proxyPage = (await host.GetAsync("/admin/proxy-settings")).Text;
                Assert.Contains("<div id=\"settings\" style=\"display: none;\" class=\"full-width\">", proxyPage);
                Assert.Contains("Proxy settings saved!", proxyPage);
                var information = (await host.GetAsync("/admin/information")).Text;
                Assert.Contains("<tr><th>Log Path</th><td>" + host.Get<IApplicationPaths>().Logs + "</td></tr>", information);
                Assert.Contains("<tr><th>Session</th><td>" + host.State.ApplicationLifetimeId + "</td></tr>", information);
                Assert.Contains("Sign in to ElvaRia again when", (await host.GetAsync("/admin/reauth")).Text);
                Assert.Contains("signed in to ElvaRia again.", (await host.GetAsync("/admin/reauth?completed=true")).Text);
                Assert.Contains("http://127.0.0.1:5080", (await host.GetAsync("/browser-not-supported")).Text);
                Assert.Equal("/admin", (await host.GetAsync("/dashboard")).Location);
                Assert.Equal("/admin", (await host.GetAsync("/admin/login")).Location);

                Assert.Equal("/admin/login", (await host.GetAsync("/admin/logout")).Location);
                Assert.Null(host.Cookie);
                Assert.Contains("<h1>Login</h1>", (await host.GetAsync("/admin/login")).Text);
                Assert.Equal(401, (await host.GetAsync("/api/stores")).Status);
                Assert.Equal(401, (await host.GetAsync("/api/localcache/status")).Status);
            }
        }

        [Fact]
        public async Task SignInGoesToTheRegionsLoginPage()
        {
            using (var host = new LocalCacheHost())
            {
                var location = (await host.GetAsync("/setup/auth?region=nz&returnUrl=/setup/start")).Location;
                Assert.Equal(host.Cloud.BaseUrl + "/connect/authorize?client_id=localcache&redirect_uri=http://127.0.0.1:9/connect&response_type=code" +
                    "&scope=localcacheapi.device offline_access&state=https%3A%2F%2Fdevice.mediabox.example%3A5443%2Fsetup%2Fstart&acr_values=tenant:nz", location);
                Assert.Equal(400, (await host.GetAsync("/setup/auth?region=fr")).Status);
            }
        }

        [Fact]
        public async Task StoresAreCreatedGrownAndDeletedWithinTheirLimits()
        {
            using (var host = new LocalCacheHost())
            {
                await host.CompleteSetupAsync();
                var folder = host.Get<IApplicationPaths>().Cache;
                Assert.Contains("\"minCacheStoreSize\":65536", (await host.GetAsync("/api/stores/create-options")).Text);
                Assert.Equal(400, (await host.PostJsonAsync("/api/stores", "{\"Path\":\"" + folder + "\",\"MaxSize\":1024}")).Status);
                var created = await host.PostJsonAsync("/api/stores", "{\"Path\":\"" + folder + "\",\"MaxSize\":1048576}");
                var id = Newtonsoft.Json.Linq.JObject.Parse(created.Text)["id"].ToString();
                Assert.Contains("\"maxSize\":1048576", (await host.GetAsync("/api/stores")).Text);

                Assert.Equal(400, (await host.PostJsonAsync("/api/stores/" + id + "/grow", "{\"MaxSize\":524288}")).Status);
                Assert.Equal(404, (await host.PostJsonAsync("/api/stores/" + Guid.NewGuid() + "/grow", "{\"MaxSize\":2097152}")).Status);
                Assert.Equal(200, (await host.PostJsonAsync("/api/stores/" + id + "/grow", "{\"MaxSize\":2097152}")).Status);
                Assert.Contains("\"bytesFree\":2097152", (await host.GetAsync("/api/stores")).Text);
                Assert.Equal(200, (await host.SendAsync("DELETE", "/api/stores/" + id)).Status);
                Assert.Equal("[]", (await host.GetAsync("/api/stores")).Text);
            }
        }

        [Fact]
        public async Task FoldersAreListedAndCreatedOnlyForFullPaths()
        {
            using (var host = new LocalCacheHost())
            {
                await host.CompleteSetupAsync();
                var folder = host.Temp.Combine("media");
                Assert.Equal(200, (await host.PostJsonAsync("/api/system/folders", "{\"Path\":\"" + folder + "\"}")).Status);
                Assert.True(Directory.Exists(folder));
                Assert.Equal(400, (await host.PostJsonAsync("/api/system/folders", "{\"Path\":\"" + folder + "\"}")).Status);

                var listing = (await host.GetAsync("/api/system/folders?path=" + Uri.EscapeDataString(host.Temp.Path))).Text;
                Assert.Contains("{\"name\":\"media\",\"path\":\"" + folder + "\"}", listing);
                Assert.Equal(400, (await host.GetAsync("/api/system/folders?path=media")).Status);
                Assert.Equal(200, (await host.GetAsync("/api/system/drives")).Status);
                Assert.Contains(Environment.MachineName, (await host.GetAsync("/api/system/environment")).Text);
            }
        }

        [Fact]
        public async Task ProxySettingsAreTestedThroughTheProxyBeforeTheyAreSaved()
        {
            using (var site = new LocalSite().Start())
            using (var proxy = new HttpProxyServer { RequiredUser = "bob", RequiredPassword = "pw" }.Start())
            using (var host = new LocalCacheHost(localCacheApi: "http://cloud.example"))
            {
                proxy.HostMap["cloud.example"] = site.Endpoint;
                var settings = "{\"UseProxy\":true,\"HttpAddress\":\"127.0.0.1\",\"HttpPort\":" + proxy.Port + ",\"UseAuthentication\":true,\"Username\":\"bob\",\"Password\":";

                Assert.Equal(400, (await host.PostJsonAsync("/api/settings/proxy/test", "{\"UseProxy\":false}")).Status);
                Assert.Contains("\"success\":true", (await host.PostJsonAsync("/api/settings/proxy/test", settings + "\"pw\"}")).Text);
                Assert.Contains("Proxy test failed", (await host.PostJsonAsync("/api/settings/proxy", settings + "\"wrong\"}")).Text);
                Assert.Equal(200, (await host.PostJsonAsync("/api/settings/proxy", settings + "\"pw\"}")).Status);
                Assert.Equal(200, (await host.PostJsonAsync("/api/settings/proxy", settings + "null}")).Status);
                Assert.Contains("GET http://cloud.example/ HTTP/1.1", proxy.Requests);
                Assert.Contains("\"useAuthentication\":true,\"username\":\"bob\",\"password\":null", (await host.GetAsync("/api/settings/proxy")).Text);

                Assert.Equal(200, (await host.PostJsonAsync("/api/settings/proxy", "{\"UseProxy\":false}")).Status);
                Assert.Contains("\"useProxy\":false", (await host.GetAsync("/api/settings/proxy")).Text);
            }
        }

        [Fact]
        public async Task ChecksReportTheDataFoldersTheCloudAndTheLocalSite()
        {
            using (var host = new LocalCacheHost())
            {
                var disk = (await host.GetAsync("/api/checks/disk")).Text;
                Assert.Equal(6, disk.Split(new[] { "\"success\":true" }, StringSplitOptions.None).Length - 1);
                Assert.Contains("{\"success\":true,\"message\":\"" + host.Cloud.BaseUrl + " is reachable\"}", (await host.GetAsync("/api/checks/http/api")).Text);
                Assert.Equal("https://local.service-host.example:5443/ping", (await host.GetAsync("/api/checks/local-site")).Text);
            }
        }

        [Fact]
        public async Task EverySocketStatusHasAnAnswer()
        {
            foreach (SocketConnectionStatus status in Enum.GetValues(typeof(SocketConnectionStatus)))
                Assert.NotNull(GetSocketStatusResponse.FromConnectionStatus(status).Message);
            Assert.Equal(GetSocketStatusResponse.SocketStatus.Connected, GetSocketStatusResponse.FromConnectionStatus(SocketConnectionStatus.Ready).Status);
            Assert.Equal(GetSocketStatusResponse.SocketErrorCode.AuthenticationFailed, GetSocketStatusResponse.FromConnectionStatus(SocketConnectionStatus.AuthenticationFailed).ErrorCode);

            using (var host = new LocalCacheHost(setUp: true))
            {
                await host.CompleteSetupAsync();
                await LocalCacheHost.WaitFor(() => host.State.IsReady);
                Assert.Contains("\"message\":\"Online\"", (await host.GetAsync("/api/localcache/status")).Text);
            }
        }
    }
}
