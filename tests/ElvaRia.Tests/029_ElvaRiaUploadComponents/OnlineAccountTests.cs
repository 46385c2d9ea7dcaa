using System;
using System.Linq;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Net;
using Microsoft.Win32;
using Xunit;

namespace ElvaRia.Tests.UploadComponents
{
    /// <summary>
    /// The online account (CvHomeUser) and the SOAP client (CvHomeAdmin) against the wsAdmin stand-in,
    /// which validates no account: the account checks stay closed. No account name or password is
    /// stored where CvHomeUser reads them.
    /// </summary>
    [Collection(WsAdminCollection.Name)]
    public class OnlineAccountTests
    {
        private readonly WsAdminFixture fx;

        public OnlineAccountTests(WsAdminFixture fx) { this.fx = fx; }

        [Fact]
        public void LoadRemoteSetting_is_refused_and_leaves_the_account_closed()
        {
            using (var user = new CvHomeUser())
            {
                Assert.False(user.LoadRemoteSetting(false, false));
                Assert.False(user.LoadSecuritySettingFromHome());
                Assert.False(user.Exists);
                Assert.Equal(AccountType.Unknown, user.CurrentUserType & AccountType.Home);
                Assert.Null(user.GetCustomerInfo());
            }
            Assert.Contains("ValidateAccountForLibrary", fx.StandIn.Calls);
            Assert.Contains("GetCustomerInfo", fx.StandIn.Calls);
        }

        [Fact]
        public void IsDataAvailableInAzure_asks_for_the_container_of_the_location()
        {
            fx.StandIn.Blobs["720/abc"] = new byte[] { 1 };
            using (var admin = new CvHomeAdmin())
            {
                Assert.True(admin.IsDataAvailableInAzureInThread(WsAdminFixture.User, WsAdminFixture.Password, DataLocations.MP4_720, "abc"));
                Assert.False(admin.IsDataAvailableInAzureInThread(WsAdminFixture.User, WsAdminFixture.Password, DataLocations.MP4_480, "abc"));
            }
        }

        [Fact]
        public void A_call_that_meets_a_network_failure_is_made_again()
        {
            fx.StandIn.Data.UnavailableCalls = 1;
            int before = fx.StandIn.Calls.Count;
            using (var admin = new CvHomeAdmin())
                Assert.False(admin.IsDataAvailableInAzureInThread(WsAdminFixture.User, WsAdminFixture.Password, DataLocations.MP4_240, "none"));
            Assert.Equal(2, fx.StandIn.Calls.Skip(before).Count(c => c == "IsDataAvailableInAzure"));
        }

        [Fact]
        public void The_start_up_check_refuses_a_library_without_an_online_account()
        {
            using (var dir = new TempDir())
            {
                var e = Assert.Throws<Exception>(() => EnvironmentAnalyst.AnalzyeFolderPermissionsBinaryDirPath(dir.Path));
                Assert.StartsWith("No ElvaRia Online account info is found", e.Message);
            }
        }
    }

    [Collection("ElvaRiaLibraryRegistry")]
    public class WirelessFlagTests
    {
        [Theory]
        [InlineData("0", false)]
        [InlineData("abc", true)]
        public void WirelessEnabled_reads_the_stored_flag(string stored, bool expected)
        {
            using (var values = new RegistryValues(@"SOFTWARE\ElvaRia\ElvaRia Home", "WirelessEnabled"))
            {
                values.Set("WirelessEnabled", stored);
                using (var user = new CvHomeUser())
                    Assert.Equal(expected, user.WirelessEnabled);
            }
        }

        [Fact]
        public void The_saved_account_is_read_back_from_the_registry()
        {
            using (var values = new RegistryValues(@"SOFTWARE\ElvaRia\ElvaRia Home", "HomeAccountName", "HomeAccountPassword"))
            {
                values.Set("HomeAccountName", "ann");
                values.Set("HomeAccountPassword", new ElvaRiaPackageUtil.CvCrypto().EncryptTo64BaseString("pw1"));
                using (var user = new CvHomeUser())
                    Assert.Equal(new[] { "ann", "pw1" }, new[] { user.UserName, user.Password });
            }
        }
    }
}
