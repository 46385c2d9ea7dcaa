using System;
using ElvaRia.Components.Configuration;
using ElvaRia.Library.Components;
using ElvaRia.Library.Components.Client;
using ElvaRia.Library.Components.Client.Controllers;
using ElvaRia.Tests.SharedLibraries;
using Xunit;

namespace ElvaRia.Tests.LibraryClient
{
    /// <summary>SSO and online URLs from the library server's command socket, as ClientServiceProvider joins them.</summary>
    [Collection(LibraryServerCollection.Name)]
    public class RemoteOnlineInfoManagerTests : IDisposable
    {
        private static readonly Guid ListId = new Guid("{61E3BB89-1C59-4B62-AF00-FF7ADE4E7DAD}");
        private readonly RegistrySnapshot player = new RegistrySnapshot(CConfigTests.Root + "Player");

        public RemoteOnlineInfoManagerTests()
        {
            LibraryServerHost.DeleteStoredList(ListId);
            CConfig.Player.ServerIP = "127.0.0.1";
        }

        public void Dispose()
        {
            player.Restore();
            LibraryServerHost.DeleteStoredList(ListId);
        }

        private static IOnlineInfoManager Client()
        {
            var services = ClientServiceProvider.CreateBasicService(null);
            ((ServerSettingManager)services.GetService(typeof(IServerSettingManager))).InstanceType = InstanceTypes.Player;
            return (IOnlineInfoManager)services.GetService(typeof(IOnlineInfoManager));
        }

        [Fact]
        public void GetOnlineUrl_asks_the_server_with_the_tracking_code()
        {
            using (var server = LibraryServerHost.Start(9053))
            {
                OnlineUrl url = Client().GetOnlineUrl("AB12");
                Assert.Equal(OnlineUrlSources.ONLINE, url.Source);
                Assert.Equal("http://127.0.0.1/play/AB12", url.Url);
                Assert.EndsWith("|p=AB12", server.Requests[0]);
            }
        }

        [Fact]
        public void GetSsoUrl_prefers_the_server_stores_it_and_falls_back_to_the_stored_url()
        {
            string expected = "http://127.0.0.1/sso?user=" + Uri.EscapeDataString(Environment.UserDomainName + "\\" + Environment.UserName);
            using (var server = LibraryServerHost.Start(9053))
            {
                Assert.Equal(expected, Client().GetSsoUrl().Url);
                Assert.StartsWith("38|", server.Requests[0]);
            }

            IOnlineInfoManager offline = Client();          // no server now: the stored URL
            SsoUrl stored = offline.GetSsoUrl();
            Assert.Equal(expected, stored.Url);
            Assert.True(stored.Available);

            using (var server = LibraryServerHost.Start(9053))
            {
                Assert.Same(stored, offline.GetSsoUrl());    // cached once retrieved
                Assert.Empty(server.Requests);
            }
        }

        [Fact]
        public void Without_server_or_stored_url_both_lookups_give_null_or_throw()
        {
            IOnlineInfoManager client = Client();
            Assert.Null(client.GetSsoUrl());
            Assert.Throws<System.Net.WebException>(() => client.GetOnlineUrl("AB12"));
        }

        [Fact]
        public void A_first_sso_lookup_without_server_or_stored_url_is_tried_again()
        {
            IOnlineInfoManager client = Client();
            Assert.Null(client.GetSsoUrl());
            using (var server = LibraryServerHost.Start(9053))
            {
                Assert.StartsWith("http://127.0.0.1/sso?user=", client.GetSsoUrl().Url);
                Assert.StartsWith("38|", server.Requests[0]);
            }
        }
    }
}
