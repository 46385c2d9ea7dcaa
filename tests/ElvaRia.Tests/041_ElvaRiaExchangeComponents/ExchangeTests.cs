using System;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using ElvaRia.Components.CommonFolder;
using ElvaRia.Exchange.Components;
using ElvaRia.Exchange.Components.Models;
using ElvaRiaPackageUtil;
using Microsoft.Win32;
using Xunit;

namespace ElvaRia.Tests.ExchangeComponents
{
    /// <summary>Exchange asset cache, legacy cache, share copies (041).</summary>
    public class ExchangeContentTests : IDisposable
    {
        readonly string _bin = Path.Combine(Path.GetTempPath(), "t041_" + Guid.NewGuid().ToString("N"));
        readonly IExchangeContentManager _manager;

        public ExchangeContentTests()
        {
            _manager = ExchangeContentManagerFactory.CreateLocalManager(new ServiceContainer(), _bin);
        }

        public void Dispose()
        {
            try { Directory.Delete(_bin, true); } catch { }
        }

        static ExchangeAsset Asset(string title, string version, params int[] imports)
        {
            var asset = new ExchangeAsset { Id = 42, Title = title, BroadcastTime = new DateTime(2020, 5, 6, 20, 30, 0), CategoryName = "News", ChannelName = "ABC", Version = version };
            foreach (int id in imports)
                asset.InstalledAssets.Add(new ExchangeInstalledAsset { Id = id, CreationTime = new DateTime(2020, 5, 7) });
            return asset;
        }

        string AssetFile(string dir, string id)
        {
            return Path.Combine(_bin, "Cache", "PushTo", "Exchange", dir, id + ".xml");
        }

        [Fact]
        public void SaveAssetInfo_GetAssetInfoGivesItBack()
        {
            _manager.SaveAssetInfo(Asset("Evening News", "1.0", 5));
            Assert.True(File.Exists(AssetFile("Asset", "42")));

            ExchangeAsset got = _manager.GetAssetInfo("42");
            Assert.Equal(new object[] { 42UL, "Evening News", new DateTime(2020, 5, 6, 20, 30, 0), "News", "ABC", null, "1.0" },
                new object[] { got.Id, got.Title, got.BroadcastTime, got.CategoryName, got.ChannelName, got.RegionName, got.Version });
            Assert.Same(got, got.InstalledAssets.Single().Asset);
            Assert.Equal(5, got.InstalledAssets.Single().Id);
            Assert.Null(_manager.GetAssetInfo("43"));
        }

        [Fact]
        public void SaveAssetInfo_SameKeyUpdatesVersionOnlyFrom10AndAddsImportsOnce_OtherTitleAddsAnAsset()
        {
            _manager.SaveAssetInfo(Asset("Evening News", "1.0", 5));
            _manager.SaveAssetInfo(Asset("Evening News", "2.0", 5, 6));
            _manager.SaveAssetInfo(Asset("Evening News", "3.0", 6));
            _manager.SaveAssetInfo(Asset("Late News", "1.0", 9));

            ExchangeAsset got = _manager.GetAssetInfo("42");
            Assert.Equal("2.0", got.Version);
            Assert.Equal(new[] { 5, 6 }, got.InstalledAssets.Select(i => i.Id));
            var file = System.Xml.Linq.XDocument.Load(AssetFile("Asset", "42"));
            Assert.Equal(new[] { "Evening News", "Late News" }, file.Root.Elements("Asset").Select(a => (string)a.Attribute("title")));
        }

        [Fact]
        public void GetAllAssetInfo_SkipsUnreadableFiles()
        {
            _manager.SaveAssetInfo(Asset("Evening News", "1.0", 5));
            File.WriteAllText(AssetFile("Asset", "bad"), "<Assets><Asset id='x' /></Assets>");
            File.WriteAllText(AssetFile("Asset", "empty"), "<Assets />");
            Assert.Equal(new[] { 42UL }, _manager.GetAllAssetInfo().Select(a => a.Id));
        }

        [Fact]
        public void MoveToLegacyAssetFolder_ReplacesTheOlderLegacyFile()
        {
            Assert.Null(_manager.GetLegacyAssetInfo("42"));
            _manager.SaveAssetInfo(Asset("Old", "1.0"));
            _manager.MoveToLegacyAssetFolder("42");
            _manager.SaveAssetInfo(Asset("New", "1.0"));
            _manager.MoveToLegacyAssetFolder("42");

            Assert.False(File.Exists(AssetFile("Asset", "42")));
            Assert.Equal("New", _manager.GetLegacyAssetInfo("42").Title);
            File.WriteAllText(AssetFile("LegacyAsset", "42"), "");
            Assert.Null(_manager.GetLegacyAssetInfo("42"));
        }

        [Fact]
        public void SaveAssetToShare_CopiesThePackageAndAssetExistsSeesIt()
        {
            string clk = Path.Combine(_bin, "in.clk");
            Directory.CreateDirectory(_bin);
            string checksum = ClkFile.Write(clk, "Evening News", Enumerable.Range(0, 5000).Select(i => (byte)i).ToArray());
            Assert.False(_manager.AssetExists("42"));

            _manager.SaveAssetToShare(Asset("Evening News", "1.0"), clk, false, null, "from exchange");

            Assert.True(_manager.AssetExists("42"));
            CLK copy = CLK.LoadXml(Path.Combine(_bin, "Shared", "Exchange", "42.xml"));
            Assert.Equal(0x20FB, copy.LocalRefFactor);
            Assert.Equal("from exchange", copy.Comment);
            Assert.True(File.Exists(Path.Combine(_bin, "Shared", "Exchange", "42", checksum + ".mp4")));
        }

        [Fact]
        public void SaveAssetMetadataToShare_WritesOnlyTheClk()
        {
            using (var package = new ClkPackage { Title = "Evening News" })
            {
                package.Chapters.Add(new ClkPackage.Chapter { Number = 1, Checksum = "CD", Extension = ".mp4", Time = 30 });
                _manager.SaveAssetMetadataToShare(package, "42_1", null);
            }
            CLK copy = CLK.LoadXml(Path.Combine(_bin, "Shared", "Exchange", "42_1.xml"));
            Assert.Equal(@"42_1\CD.mp4", copy.Chapters.Single().Path);
            Assert.Equal(0x20FB, copy.LocalRefFactor);
            Assert.False(Directory.Exists(Path.Combine(_bin, "Shared", "Exchange", "42_1")));
        }
    }

    /// <summary>The Exchange account in HKLM SOFTWARE\ElvaRia\ElvaRia Exchange (041).</summary>
    public class ExchangeAccountTests : IDisposable
    {
        const string Key = @"SOFTWARE\ElvaRia\ElvaRia Exchange";

        public ExchangeAccountTests()
        {
            Registry.LocalMachine.DeleteSubKeyTree(Key, false);
        }

        public void Dispose()
        {
            Registry.LocalMachine.DeleteSubKeyTree(Key, false);
        }

        static ExchangeAccount Read()
        {
            var services = new ServiceContainer();
            services.AddService(typeof(CvCrypto), new CvCrypto());
            return ExchangeAccountManagerFactory.CreateLocalAccountManager(services).GetAccountInfo();
        }

        [Fact]
        public void GetAccountInfo_ReadsTheUserAndDecryptsThePassword()
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(Key))
            {
                key.SetValue("Username", "anna");
                key.SetValue("RegistryCheck", Convert.FromBase64String(new CvCrypto().EncryptTo64BaseString("s3cret")), RegistryValueKind.Binary);
            }
            ExchangeAccount account = Read();
            Assert.Equal("anna", account.UserName);
            Assert.Equal("s3cret", account.Password);
        }

        [Fact]
        public void GetAccountInfo_NoKeyOrEmptyUser_GivesNullWithoutReadingThePassword()
        {
            Assert.Null(Read());
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(Key))
            {
                key.SetValue("Username", "");
                key.SetValue("RegistryCheck", "not bytes");
            }
            Assert.Null(Read());
        }
    }
}
