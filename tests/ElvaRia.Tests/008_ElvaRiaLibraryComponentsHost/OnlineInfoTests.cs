using System;
using System.ComponentModel.Design;
using ElvaRia.Library.Api.Client;
using ElvaRia.Library.Components;
using ElvaRia.Library.Components.Host;
using ElvaRia.Library.Components.Host.Controllers;
using ElvaRia.Stubs.Online;
using ElvaRia.Tests.LibraryApiClient;
using Xunit;

namespace ElvaRia.Tests.LibraryHost
{
    /// <summary>
    /// Online links and the school SSO URL as the host joins them (HostServiceProvider's order), on the online
    /// stand-in; the wsAdmin customer lookup finds no account here, so links come from the cache or the default.
    /// Not in the "ElvaRiaOnline" collection: that one runs before any System.Web use, and the wsAdmin SOAP client
    /// (System.Web.Services) swaps Mono's configuration system like HttpUtility does.
    /// </summary>
    [Collection(HostCollection.Name)]
    public class OnlineInfoTests
    {
        /// <summary>029's wsAdmin stand-in at its default address, so the customer lookup is refused at once.</summary>
        private static IDisposable WsAdmin()
        {
            return new ElvaRia.Stubs.WsAdmin.WsAdminStandIn(new ElvaRia.Stubs.WsAdmin.WsAdminData(), 28029);
        }

        private static ServiceContainer Services()
        {
            var container = new ServiceContainer();
            container.AddService(typeof(IOnlineLinkManager), new OnlineLinkCachingManager(container));
            container.AddService(typeof(IOnlineService), OnlineServiceClientFactory.CreateServiceClient(container));
            container.AddService(typeof(IOnlineInfoManager), OnlineInfoManagerFactory.CreateLocalManager(container));
            container.AddService(typeof(IOnlineApiClient), OnlineApiServiceClientFactory.CreateServiceClient(container));
            return container;
        }

        [Fact]
        public void Online_url_comes_from_the_link_cache_else_the_default_link()
        {
            Online.Start();
            using (WsAdmin())
            {
                var services = Services();
                var info = (IOnlineInfoManager)services.GetService(typeof(IOnlineInfoManager));
                string code = "T" + Guid.NewGuid().ToString("N").Substring(0, 8);

                OnlineUrl local = info.GetOnlineUrl(code);
                Assert.Equal(OnlineUrlSources.LOCAL, local.Source);
                Assert.Equal(ElvaRia.OnlineLinkUtil.GetOnlineLink(code), local.Url);

                var links = (IOnlineLinkManager)services.GetService(typeof(IOnlineLinkManager));
                links.SetLink(code, new OnlineLink { PlayLink = "" });    // no play link: not kept
                Assert.Null(links.GetLink(code));
                links.SetLink(code, new OnlineLink { PlayLink = "http://127.0.0.1/play/" + code });
                OnlineUrl online = info.GetOnlineUrl(code);
                Assert.Equal(OnlineUrlSources.ONLINE, online.Source);
                Assert.Equal("http://127.0.0.1/play/" + code, online.Url);
            }
        }

        [Fact]
        public void Sso_url_is_not_asked_for_an_empty_customer()
        {
            var data = new OnlineData();
            data.SchoolSso[Guid.Empty.ToString()] = "http://127.0.0.1/sso";
            OnlineStandIn online = Online.Start(data);
            var info = (IOnlineInfoManager)Services().GetService(typeof(IOnlineInfoManager));

            // The customer lookup finds no account, so no sign-on details are asked or kept.
            using (WsAdmin())
                Assert.Null(info.GetSsoUrl());
            Assert.DoesNotContain(online.Requests, r => r.Url.Contains("schoolssourl"));
        }
    }
}
