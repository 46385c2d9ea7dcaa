using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Web.Services.Protocols;
using ElvaRia.MediaStore.Components;
using ElvaRia.MediaStore.Components.StoreService;
using ElvaRia.Stubs.MediaStoreService;
using ElvaRia.Upload.Components;
using ElvaRiaPackageUtil;
using Xunit;

namespace ElvaRia.Tests.MediaStoreComponents
{
    using RatingHelper = global::ElvaRia.MediaStore.Components.Controllers.RatingHelper;
    using StringHelper = global::ElvaRia.MediaStore.Components.Controllers.StringHelper;

    /// <summary>MediaStore asset records, shared copies, metadata to the share and the customer-info check (024).</summary>
    public class MediaStoreTests : IDisposable
    {
        readonly string _bin = Path.Combine(Path.GetTempPath(), "t024_" + Guid.NewGuid().ToString("N"));
        readonly ServiceContainer _services = new ServiceContainer();
        readonly string _assetId = Guid.NewGuid().ToString();

        public void Dispose()
        {
            try { Directory.Delete(_bin, true); } catch { }
        }

        AssetInfo Asset(string title, string version, int importId)
        {
            var asset = new AssetInfo { CvcId = 7, Id = _assetId, ItemCode = "MS0001", ModificationTime = new DateTime(2021, 3, 4, 5, 6, 7), Title = title, Version = version };
            var shared = new AssetSharedInfo { Id = _assetId + "_1", CreationTime = new DateTime(2021, 3, 5) };
            shared.ImportInfo.Add(new AssetImportInfo { Id = importId, ImportTime = new DateTime(2021, 3, 6) });
            asset.SharedInfo.Add(shared);
            return asset;
        }

        [Fact]
        public void SaveAssetInfo_GetAssetInfoGivesTheSameFields()
        {
            IMediaStoreAssetManager manager = MediaStoreAssetManagerFactory.CreateManager(_services, _bin);
            manager.SaveAssetInfo(Asset("Stars", "2.0", 11));

            AssetInfo got = manager.GetAssetInfo(_assetId);
            Assert.Equal(new object[] { 7, _assetId, "MS0001", new DateTime(2021, 3, 4, 5, 6, 7), "Stars", "2.0" },
                new object[] { got.CvcId, got.Id, got.ItemCode, got.ModificationTime, got.Title, got.Version });
            AssetSharedInfo shared = got.SharedInfo.Single();
            Assert.Equal(_assetId + "_1", shared.Id);
            Assert.Equal(11, shared.ImportInfo.Single().Id);
            string fileId = Guid.Parse(_assetId).ToUpper();
            Assert.True(File.Exists(Path.Combine(_bin, "Cache", "PushTo", "MediaStore", "Asset", fileId + ".xml")));
            Assert.Equal(new[] { fileId }, manager.GetAllAssetId());
            Assert.Equal("Stars", manager.GetAllAssets().Single().Title);
        }

        [Fact]
        public void SaveAssetInfo_UpgradesOnlyA10VersionAndAppendsNewImports()
        {
            IMediaStoreAssetManager manager = MediaStoreAssetManagerFactory.CreateManager(_services, _bin);
            manager.SaveAssetInfo(Asset("Stars", "1.0", 11));
            manager.SaveAssetInfo(Asset("Stars", "2.0", 12));
            manager.SaveAssetInfo(Asset("Stars", "3.0", 11));
            manager.SaveAssetInfo(Asset("Moon", "1.0", 13));

            List<AssetInfo> all = manager.GetAllAssetInfo(_assetId).ToList();
            Assert.Equal(new[] { "Stars", "Moon" }, all.Select(a => a.Title));
            Assert.Equal("2.0", all[0].Version);
            Assert.Equal(new[] { 11, 12 }, all[0].SharedInfo.Single().ImportInfo.Select(i => i.Id));
        }

        [Fact]
        public void EmptyFolder_HasNoAssets_AndAnAssetWithoutAttributesReadsDefaults()
        {
            IMediaStoreAssetManager manager = MediaStoreAssetManagerFactory.CreateManager(_services, _bin);
            Assert.Empty(manager.GetAllAssets());
            Assert.Null(manager.GetAssetInfo("MS1"));
            Assert.False(manager.HasAssetExisted("MS1"));

            File.WriteAllText(Path.Combine(_bin, "Cache", "PushTo", "MediaStore", "Asset", "MS1.xml"), "<assets><asset id=''><shareds><shared><imports><import /></imports></shared></shareds></asset></assets>");
            AssetInfo got = manager.GetAssetInfo("MS1");
            Assert.Equal(new object[] { 0, null, null, DateTime.MinValue, null, "1.0" },
                new object[] { got.CvcId, got.Id, got.ItemCode, got.ModificationTime, got.Title, got.Version });
            AssetSharedInfo shared = got.SharedInfo.Single();
            Assert.Null(shared.Id);
            Assert.Equal(DateTime.MinValue, shared.CreationTime);
            Assert.Equal(0, shared.ImportInfo.Single().Id);
        }

        [Fact]
        public void SaveAssetMetadataToShare_WritesTheClkIntoTheMediaStoreShare()
        {
            var shares = MediaStoreSharedManagerFactory.CreateManager(_services, _bin);
            var assets = MediaStoreAssetManagerFactory.CreateManager(_services, _bin);
            string baseName = Guid.Parse(_assetId).ToUpper();
            using (var package = new ClkPackage { Title = "Stars", Identifier = "MS0001", Producer = "P", Publisher = "Q" })
            {
                package.Chapters.Add(new ClkPackage.Chapter { Number = 1, Title = "One", Checksum = "AB", Extension = ".mp4", Time = 90 });
                shares.SaveAssetMetadataToShare(package, baseName, "pushed");
            }

            var clk = ElvaRia.Components.CommonFolder.CLK.LoadXml(Path.Combine(_bin, "Shared", "MediaStore", baseName + ".xml"));
            Assert.Equal(9138L, clk.LocalRefFactor);
            Assert.Equal("pushed", clk.Comment);
            Assert.Equal(baseName + @"\AB.mp4", clk.Chapters.Single().Path);
            Assert.True(assets.HasAssetExisted(baseName));
        }

        [Fact]
        public void SharedLookups_ByIdByAssetAndAll()
        {
            var shares = MediaStoreSharedManagerFactory.CreateManager(_services, _bin);
            string working = Guid.Parse(_assetId).ToUpper();
            using (var package = new ClkPackage { Title = "Stars", Identifier = "MS0001", Producer = "P", Publisher = "Q" })
                shares.SaveAssetMetadataToShare(package, working, null);
            Assert.Null(shares.GetSharedInfo("nothing"));

            // A share recorded in the cache wins over the working folder.
            AssetInfo asset = Asset("Cached", "1.0", 1);
            shares.SaveSharedInfo(new AssetSharedInfo { Id = "S1", CreationTime = new DateTime(2022, 1, 1) }, asset);
            Assert.Equal(new DateTime(2022, 1, 1), shares.GetSharedInfo("S1").CreationTime);
            Assert.Equal("Cached", shares.GetAssetInfo(new AssetSharedInfo { Id = "S1" }).Single().Title);

            AssetSharedInfo fromWorking = shares.GetSharedInfo(working);
            Assert.Equal(working, fromWorking.Id);
            AssetInfo fromClk = shares.GetAssetInfo(fromWorking).Single();
            Assert.Equal(new object[] { working, "MS0001", "Stars", 0 }, new object[] { fromClk.Id, fromClk.ItemCode, fromClk.Title, fromClk.CvcId });

            Assert.Equal(new[] { working }, shares.GetSharedInfos(_assetId).Select(s => s.Id));
            Assert.Empty(shares.GetSharedInfos(Guid.NewGuid().ToString()));
            Assert.Equal(new[] { working }, shares.GetSharedInfo().Select(s => s.Id));
        }

        [Fact]
        public void GetCustomerInfo_WithoutActivationFile_StopsBeforeTheServiceAndCachesNothing()
        {
            _services.AddService(typeof(IActivationDataManager), ActivationDataManagerFactory.CreateSimpleManager(null, Path.Combine(_bin, "CVDB.mdb")));
            IMediaStoreCustomerInfoManager manager = MediaStoreCustomerInfoManagerFactory.CreateRemoteManager(_services);
            using (var service = new MediaStoreServiceStandIn(28024))
            {
                Assert.StartsWith("Cannot find activation file", Assert.Throws<FileNotFoundException>(() => manager.GetCustomerInfo()).Message);
                Assert.Throws<FileNotFoundException>(() => manager.GetCustomerInfo());
                Assert.Empty(service.Calls);
            }
        }

        /// <summary>The SOAP call behind the activation check, against the stand-in at 024's default service URL.</summary>
        [Fact]
        public void MediaStoreService_IsRefusedByTheStoreService()
        {
            using (var service = new MediaStoreServiceStandIn(28024))
            using (var client = new MediaStoreService())
            {
                BaseResponseModelOfGetCustomerInformationResponseModel response = client.GetCustomerInformation2("YOUR-APP-ID", "KEY-1");
                Assert.False(response.IsValid);
                Assert.Null(response.Result);
                Assert.Contains("YOUR-APP-ID", response.Error.Message);
                Assert.Equal(new[] { "GetCustomerInformation2 YOUR-APP-ID KEY-1" }, service.Calls);

                service.Fault = true;
                Assert.Throws<SoapException>(() => client.GetCustomerInformation2("YOUR-APP-ID", "KEY-1"));
            }
        }

        [Fact]
        public void RatingHelper_MapsLabelsAndIdsBothWays()
        {
            string[] labels = { "E", "G", "PG", "M", "MA", "R", "Unrated" };
            Assert.Equal(labels, Enumerable.Range(1, 7).Select(RatingHelper.GetRatingLabel));
            Assert.Equal(Enumerable.Range(1, 7), labels.Select(RatingHelper.GetRatingId));
            Assert.Equal("G", RatingHelper.GetRatingLabel(0));
            Assert.Equal(2, RatingHelper.GetRatingId("pg"));
            Assert.Equal(2, RatingHelper.GetRatingId(null));
        }

        [Fact]
        public void StringHelper_FormatsNewlinesAndSkipsEmptyJsonValues()
        {
            Assert.Equal("", StringHelper.FormatNewline(null));
            Assert.Equal("a" + Environment.NewLine + "b", StringHelper.FormatNewline("a\nb"));
            var properties = new Dictionary<string, string> { { "title", "Stars" }, { "empty", "" }, { "none", null }, { "code", "MS1" } };
            Assert.Equal("{\"title\": \"Stars\", \"code\": \"MS1\"}", StringHelper.GenerateJsonString(properties));
            Assert.Equal("{}", StringHelper.GenerateJsonString(new Dictionary<string, string>()));
        }
    }
}
