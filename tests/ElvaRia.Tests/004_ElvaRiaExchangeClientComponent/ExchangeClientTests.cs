using System;
using System.IO;
using System.Linq;
using ElvaRia.Exchange.Client.Component;
using ElvaRia.Library.Api.Client.Models;
using ElvaRia.Library.Api.Client.Models.Authorization.Client;
using ElvaRia.Stubs.Online;
using ElvaRia.Tests.LibraryApiClient;
using Newtonsoft.Json.Linq;
using Xunit;

namespace ElvaRia.Tests.ExchangeClient
{
    [Collection(OnlineCollection.Name)]
    public class ExchangeClientTests
    {
        private static OnlineStandIn SignedIn(OnlineData data)
        {
            data.Users["ann"] = "pw1";
            var online = Online.Start(data);
            var auth = ExchangeServiceProvider.Instance.AuthorizationManager;
            auth.UserName = "ann";
            auth.Password = "pw1";
            Assert.NotNull(auth.ObtainAuthorizationTokenByPassword().access_token);
            return online;
        }

        [Fact]
        public void SignIn_ByPasswordRefreshAndCode_CachesTheToken()
        {
            var data = new OnlineData();
            data.AuthorizationCodes["code1"] = "ann";
            SignedIn(data);
            var auth = ExchangeServiceProvider.Instance.AuthorizationManager;
            var first = auth.GetAccessToken();
            var refreshed = auth.ObtainAuthorizationTokenByRefreshToken();
            Assert.Equal(refreshed.access_token, auth.GetAccessToken());
            Assert.NotEqual(first, refreshed.access_token);

            auth.AuthorizationCode = "code1";
            Assert.Equal(auth.ObtainAuthorizationTokenByCode().access_token, auth.GetAccessToken());
            // A refused code is handed back but not cached.
            var token = auth.GetAccessToken();
            Assert.Equal("invalid_grant", auth.ObtainAuthorizationTokenByCode().error);
            Assert.Equal(token, auth.GetAccessToken());
        }

        [Fact]
        public void SaveAuthToken_KeepsOnlyResponsesWithAccessAndRefreshToken()
        {
            var auth = new AuthorizationTokenManager();
            Assert.False(auth.SaveAuthToken(new CvTokenResponse { access_token = "a" }));
            Assert.Null(auth.GetAccessToken());
            Assert.True(auth.SaveAuthToken(new CvTokenResponse { access_token = "a", refresh_token = "r" }));
            Assert.Equal("a", auth.GetAccessToken());
        }

        [Fact]
        public void Catalogue_CategoriesFlattenRootFirstAndPagesAreCollected()
        {
            var data = new OnlineData();
            data.Categories = JArray.Parse("[{Id:1,Name:'Science',Children:[{Id:2,Name:'Physics',Children:[{Id:3,Name:'Optics'}]},{Id:4,Name:'Biology'}]},{Id:5,Name:'Arts'}]");
            for (var i = 1; i <= 150; i++)
                data.Channels.Add(new JObject { ["Id"] = i, ["Name"] = "Channel " + i, ["Number"] = i });
            data.Ratings = JArray.Parse("[{Id:1,Code:'G'},{Id:2,Code:'PG'}]");
            data.Series = JArray.Parse("[{Id:1,Name:'Blue Planet'},{Id:2,Name:'Planet Earth'},{Id:3,Name:'Cosmos'}]");
            SignedIn(data);
            var manager = ExchangeServiceProvider.Instance.ExchangeVideoManager;

            Assert.Equal(new[] { "Science", "Science->Physics", "Science->Physics->Optics", "Science->Biology", "Arts" },
                manager.GetAllFormattedCategories().Select(c => c.Name));
            Assert.Equal(150, manager.GetBroadcastChannels().Count());
            Assert.Equal(new[] { "G", "PG" }, manager.GetVieoRatings().Select(r => r.Code));
            Assert.Equal(3, manager.GetVieoSeries().Count());
            Assert.Equal(new[] { "Blue Planet", "Planet Earth" }, manager.SearchVieoSeries("planet").Select(s => s.Name));
        }

        [Fact]
        public void Upload_401RefreshesOnceAndRetries()
        {
            var data = new OnlineData();
            data.MasterVideos = JArray.Parse("[{Id:9,Name:'Volcanoes',TrackingCode:'TC9'}]");
            var online = SignedIn(data);
            var manager = ExchangeServiceProvider.Instance.ExchangeVideoManager;

            Assert.True(manager.VideoUploaded("TC9"));
            Assert.False(manager.VideoUploaded("TC1"));
            online.ExpireAccessTokens();
            online.ClearRequests();
            Assert.True(manager.AddVideoToExchange(new LSMasterVideo { Name = "Rivers", TrackingCode = "TC1" }));
            Assert.Equal(new[] { "/v3/master/exchange/videos", "/connect/token", "/v3/master/exchange/videos" }, online.Requests.Select(r => r.Url));
            Assert.True(manager.VideoUploaded("TC1"));
            Assert.Equal("Oceans", manager.AddSeriesToExchange(new LSMasterSeries { Name = "Oceans" }).Name);
            // Already on the exchange: the server refuses (409).
            Assert.False(manager.AddVideoToExchange(new LSMasterVideo { Name = "Rivers", TrackingCode = "TC1" }));
        }

        [Fact]
        public void VideoUploaded_IsUnknownWhenRefreshFails()
        {
            var online = SignedIn(new OnlineData());
            online.Reset(online.Data);
            Assert.Null(ExchangeServiceProvider.Instance.ExchangeVideoManager.VideoUploaded("TC9"));
        }

        [Fact]
        public void GetKeys_SplitsCallbackUrlIntoPairs()
        {
            var keys = WebBrowserHelper.GetKeys("oob://localhost/cb?x=1#code=abc&state=s1");
            Assert.Equal("abc", keys["code"]);
            Assert.Equal("s1", keys["state"]);
            Assert.Equal("1", WebBrowserHelper.GetKeys("x=1")["x"]);
            Assert.Equal("a+b==", WebBrowserHelper.GetKeys("code=a%2Bb%3D%3D&state=s1")["code"]);
            Assert.Throws<InvalidOperationException>(() => WebBrowserHelper.GetKeys("cb?code"));
            Assert.Throws<ArgumentException>(() => WebBrowserHelper.GetKeys("cb?a=1&a=2"));
        }
    }
}
