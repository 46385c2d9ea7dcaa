using System;
using System.Collections.Generic;
using System.Globalization;
using System.Linq;
using System.Net;
using System.Threading;
using ElvaRia.Library.Api.Client;
using ElvaRia.Library.Api.Client.Controllers;
using ElvaRia.Library.Api.Client.Controllers.Factories;
using ElvaRia.Library.Api.Client.Models;
using ElvaRia.Library.Api.Client.Models.Heartbeat_Service;
using ElvaRia.Library.Api.Client.Models.HomeApi;
using ElvaRia.Library.Api.Client.Properties;
using ElvaRia.Library.Api.Client.Utilities;
using ElvaRia.Stubs.Online;
using Newtonsoft.Json.Linq;
using Xunit;

namespace ElvaRia.Tests.LibraryApiClient
{
    [Collection(OnlineCollection.Name)]
    public class ApiClientTests
    {
        private static void WaitFor(Func<bool> condition)
        {
            for (var i = 0; i < 100 && !condition(); i++)
                Thread.Sleep(100);
        }

        [Fact]
        public void Tokens_PasswordRefreshAndCode_AreIssuedAndBadGrantsRefused()
        {
            var data = new OnlineData();
            data.Users["ann"] = "pw1";
            data.AuthorizationCodes["code7"] = "ann";
            Online.Start(data);
            var client = AuthorizationServiceClientFactory.CreateServiceClient(null);

            var byPassword = client.RequestAccessToken("ann", "pw1");
            Assert.False(string.IsNullOrEmpty(byPassword.access_token));
            var byRefresh = client.RequestAccessTokenByRefreshToken(byPassword.refresh_token);
            Assert.False(string.IsNullOrEmpty(byRefresh.access_token));
            Assert.NotEqual(byPassword.access_token, byRefresh.access_token);

            Assert.False(string.IsNullOrEmpty(client.RequestAccessTokenByAuthorizationCode("code7").access_token));
            // Codes are single-use; the refusal comes back in-band.
            var reused = client.RequestAccessTokenByAuthorizationCode("code7");
            Assert.Null(reused.access_token);
            Assert.Equal("invalid_grant", reused.error);
            Assert.Equal("invalid_grant", client.RequestAccessToken("ann", "wrong").error);
        }

        [Fact]
        public void GetAuthRequestUri_NamesRegionAndClientOfStagingFlag()
        {
            Online.Start();
            var uri = AuthorizationClient.GetAuthRequestUri("eu").ToString();
            Assert.StartsWith(OnlineStandIn.Shared.BaseUri + "connect/authorize?client_id=YOUR_CLIENT_ID&", uri);
            Assert.Contains("acr_values=tenant:eu", uri);
            ElvaRia.Library.Api.Client.Properties.Settings.Default["UseStaging"] = true;
            try
            {
                Assert.Contains("client_id=YOUR_STAGING_CLIENT_ID&", AuthorizationClient.GetAuthRequestUri("au").ToString());
            }
            finally
            {
                ElvaRia.Library.Api.Client.Properties.Settings.Default["UseStaging"] = false;
            }
        }

        [Fact]
        public void DomainApi_CatalogueIsPagedSearchedAndExtended()
        {
            var data = new OnlineData();
            data.Users["ann"] = "pw1";
            data.Categories = JArray.Parse("[{Id:1,Name:'Science',Children:[{Id:2,Name:'Physics'}]}]");
            for (var i = 1; i <= 3; i++)
                data.Series.Add(new JObject { ["Id"] = i, ["Name"] = "Series " + i });
            var online = Online.Start(data);
            var token = AuthorizationServiceClientFactory.CreateServiceClient(null).RequestAccessToken("ann", "pw1").access_token;
            var domain = DomainApiClientFactory.CreateServiceClient(null);

            var categories = domain.GetMasterCategories(token);
            Assert.Equal("Physics", categories.Data.Single().Children.Single().Name);

            var page2 = domain.GetExchangeSeries(token, 2, 2);
            Assert.Equal(new[] { "Series 3" }, page2.Data.Select(s => s.Name));
            Assert.Equal(2, page2.Pagination.TotalPages);
            domain.GetMasterRatings(token, 2, 0);
            // The limit defaults to 100 when 0 or below is given.
            Assert.Equal("/v1/ratings?filter={page:2,limit:100}", Uri.UnescapeDataString(online.Requests.Last().Url));

            Assert.Equal(HttpStatusCode.OK, domain.AddNewExchangeSeries(token, new LSMasterSeries { Name = "Ocean Life" }).ResultStatus);
            Assert.Equal((ulong)4, domain.SearchExchangeSeries(token, "ocean", 1, 10).Data.Single().Id);

            var denied = domain.GetMasterChannels("not-issued", 1, 10);
            Assert.Equal(HttpStatusCode.Unauthorized, denied.ResultStatus);
            Assert.Null(denied.Data);
        }

        [Fact]
        public void OnlineCommon_PushToNotificationsAreListedNotifiedAndDeleted()
        {
            var data = new OnlineData();
            var customer = Guid.NewGuid().ToString();
            foreach (var id in new[] { "a", "b", "c" })
                data.Notifications.Add(new JObject { ["Id"] = Guid.NewGuid(), ["ExternalId"] = id, ["CustomerId"] = customer, ["ProductName"] = "Exchange", ["DateCreated"] = "2024-01-02T00:00:00" });
            var ids = data.Notifications.Select(n => (string)n["Id"]).ToList();
            var online = Online.Start(data);
            var service = OnlineCommonServiceClientFactory.CreateServiceClient(null);

            Assert.Equal(3, service.GetPushToTransactions(customer, "Exchange", new DateTime(2024, 1, 1).Ticks).Count);
            Assert.Empty(service.GetPushToTransactions(customer, "Exchange", new DateTime(2024, 2, 1).Ticks));

            Assert.True(service.NotifyPusher(ids.Take(2).ToList(), PushToAction.DownloadSucceed, true));
            Assert.Equal((int)PushToAction.DownloadSucceed, (int)online.Data.Notifications[0]["Notified"]);

            Assert.True(service.DeleteTransactions(ids.Take(2).ToList()));
            Assert.EndsWith("ids=" + ids[0] + "," + ids[1], Uri.UnescapeDataString(online.Requests.Last().Url));
            Assert.Single(online.Data.Notifications);
            // Only 200 counts: the ids are gone now and the server answers 404.
            Assert.False(service.DeleteTransactions(ids.Take(1).ToList()));

            // Null or empty id lists send nothing.
            var sent = online.Requests.Count;
            Assert.False(service.DeleteTransactions(null));
            Assert.False(service.DeleteTransactions(new List<string>()));
            Assert.Equal(sent, online.Requests.Count);
        }

        [Fact]
        public void OnlineCommon_IsConnectionErrorIsSetByTransportFailureAndClearedBy200()
        {
            var online = Online.Start();
            var service = OnlineCommonServiceClientFactory.CreateServiceClient(null);
            online.Offline = true;
            Assert.Null(service.GetPurchaseTransactions("C1", "Exchange", 0));
            Assert.True(service.IsConnectionError());
            online.Offline = false;
            Assert.NotNull(service.GetPurchaseTransactions("C1", "Exchange", 0));
            Assert.False(service.IsConnectionError());
        }

        [Fact]
        public void OnlineCommon_MasterVideoSubtitlesResourcesAndExchangeVideos()
        {
            var data = new OnlineData();
            data.Users["ann"] = "pw1";
            data.MasterVideos = JArray.Parse(@"[{Id:5,Name:'Volcanoes',TrackingCode:'TC5',LegacyExchangeId:77,CountryCode:'AUS',
                Subtitles:[{Id:'s1',FileUrl:'~/files/s1.srt',Language:'en'},{Id:'s2',FileUrl:'~/files/s2.srt',Language:'fr'}],
                Resources:[{Id:'r1',Title:'Sheet',FileUrl:'~/files/r1.pdf'}]}]");
            var online = Online.Start(data);
            var service = OnlineCommonServiceClientFactory.CreateServiceClient(null);

            Assert.Equal("Volcanoes", service.GetMasterVideo(5, "ann").Data.Name);
            Assert.Equal(HttpStatusCode.NotFound, service.GetMasterVideo(6, "ann").ResultStatus);
            Assert.Equal((ulong)5, service.GetMasterLegacyExchangeVideo(77, "ann", "AUS").Data.Id);
            var culture = Thread.CurrentThread.CurrentCulture;
            Thread.CurrentThread.CurrentCulture = new CultureInfo("en-US");
            try
            {
                Assert.Equal(online.BaseUri + "files/s1.srt", service.GetSubtitles(5, "ann").Single().FileUrl);
            }
            finally
            {
                Thread.CurrentThread.CurrentCulture = culture;
            }
            Assert.Equal("Sheet", service.GetResources(5, "ann").Single().Title);
            Assert.Null(service.GetResources(6, "ann"));

            var token = AuthorizationServiceClientFactory.CreateServiceClient(null).RequestAccessToken("ann", "pw1").access_token;
            Assert.Equal(HttpStatusCode.NotFound, service.GetMasterVideoByTrackingCode(token, "TC9").ResultStatus);
            Assert.Equal(HttpStatusCode.OK, service.AddNewExchangeVideo(token, new LSMasterVideo { Name = "Rivers", TrackingCode = "TC9" }));
            Assert.Equal((ulong)6, service.GetMasterVideoByTrackingCode(token, "TC9").Data.Id);
            Assert.Equal(HttpStatusCode.Unauthorized, service.AddNewExchangeVideo("forged", new LSMasterVideo { TrackingCode = "TC10" }));

            Assert.True(service.LogInstall(new SoftwareInstall { CrmId = 12, Version = "6.1" }));
            Assert.Equal(12, (int)online.Data.Installs.Single()["CrmId"]);
        }

        [Fact]
        public void WebplayerThumbOnlineAndAdminClients_AnswerFromTheirServices()
        {
            var data = new OnlineData();
            data.Videos = JArray.Parse("[{TrackingCode:'TC1',Title:'Coral Reefs',Chapters:[{Id:'c1',Url720p:'~/files/c1.mp4',Has720p:true}]}]");
            data.CoverImages["TC1"] = "covers/tc1.jpg";
            var school = Guid.NewGuid();
            data.SchoolSso[school.ToString()] = "https://sso.school.example/login";
            data.OnlineLinks = JArray.Parse("[{CustomerGuid:'" + school + "',TrackingCode:'TC1',Title:'Coral Reefs',PlayLink:'~/play/TC1'}]");
            var online = Online.Start(data);

            var webplayer = WebplayerApiServiceClientFactory.CreateServiceClient(null);
            var video = webplayer.GetVideoMetadataByTrackingCode("TC1");
            Assert.Equal(online.BaseUri + "files/c1.mp4", video.Chapters.Single().Url720p);

            var thumb = ThumbApiServiceClientFactory.CreateServiceClient(null);
            Assert.Equal(online.BaseUri + "files/covers/tc1.jpg", thumb.GetUrlByTrackingCode("TC1"));
            // Only the placeholder exists: no cover.
            Assert.Null(thumb.GetUrlByTrackingCode("TC2"));
            // Unreachable service: no cover.
            online.Offline = true;
            try { Assert.Null(thumb.GetUrlByTrackingCode("TC1")); }
            finally { online.Offline = false; }

            var sso = OnlineServiceClientFactory.CreateServiceClient(null).GetSchoolSso(school.ToString());
            Assert.True(sso.HasSsoUrl);
            Assert.False(OnlineServiceClientFactory.CreateServiceClient(null).GetSchoolSso(Guid.NewGuid().ToString()).HasSsoUrl);

            var link = OnlineApiServiceClientFactory.CreateServiceClient(null).GetOnlineLinkByTrackingCode(school.ToString(), "TC1");
            Assert.Equal(online.BaseUri + "play/TC1", link.PlayLink);
        }

        [Fact]
        public void Webplayer_CodeRejectedWith4xxIsNotAskedAgain()
        {
            var online = Online.Start();
            var webplayer = WebplayerApiServiceClientFactory.CreateServiceClient(null);
            Assert.Null(webplayer.GetVideoMetadataByTrackingCode("TC404"));
            online.Data.Videos.Add(new JObject { ["TrackingCode"] = "TC404", ["Title"] = "Late" });
            Assert.Null(webplayer.GetVideoMetadataByTrackingCode("TC404"));
            Assert.Single(online.Requests);
        }

        [Fact]
        public void Heartbeat_401FetchesHeartbeatTokenAndResends()
        {
            var online = Online.Start();
            HeartbeatApiClientFactory.CreateServiceClient(null).SendHeartbeat(new CustomerId { CrmId = 42 });
            // The stand-in lists a request after it has handled it: wait for the resent heartbeat's entry.
            WaitFor(() => online.Requests.Count >= 3);
            Assert.Equal(42, (int)online.Data.Heartbeats.Single()["CrmId"]);
            Assert.Equal(new[] { "/v1/heartbeat", "/connect/token", "/v1/heartbeat" }, online.Requests.Select(r => r.Url));
        }

        [Fact]
        public void Heartbeat_KeepsRetryingAt401AtMostThreeTimes()
        {
            // Tokens expire as they are issued, so every send is refused.
            var online = Online.Start(new OnlineData { TokenLifetimeSeconds = 0 });
            HeartbeatApiClientFactory.CreateServiceClient(null).SendDiagnosticsData(new DiagnosticsData { CrmId = 42 });
            WaitFor(() => online.Requests.Count >= 6);
            Thread.Sleep(500);
            Assert.Equal(3, online.Requests.Count(r => r.Url == "/v1/diagnostics"));
            Assert.Equal(3, online.Requests.Count(r => r.Url == "/connect/token"));
            Assert.Empty(online.Data.Diagnostics);
        }

        [Fact]
        public void HomeApi_UploadsSubtitleAsMultipart()
        {
            var online = Online.Start();
            var home = new HomeApiClient(null, online.BaseUri);
            var subtitle = new HomeSubtitle { TrackingCode = "TC1", Language = "en", Extension = "srt", CrmId = 7 };
            Assert.True(home.UploadSubtitle(subtitle, System.Text.Encoding.UTF8.GetBytes("1\r\n00:00:01,000 --> 00:00:02,000\r\nHello")));
            var uploaded = online.Data.UploadedSubtitles.Single();
            Assert.Equal("TC1", (string)uploaded["TrackingCode"]);
            Assert.EndsWith("Hello", (string)uploaded["FileContent"]);
        }

        [Fact]
        public void UserAgent_NamesPublisherVersionAndOs()
        {
            Assert.Matches(@"^Publisher/\S+ \(.+\)$", ApiUtilities.GetUserAgent());
        }
    }
}
