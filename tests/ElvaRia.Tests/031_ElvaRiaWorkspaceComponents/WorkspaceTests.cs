using System;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Security.Cryptography;
using ElvaRia.Components.CommonFolder;
using ElvaRia.Tests.ExchangeComponents;
using ElvaRia.Workspace.Components;
using ElvaRiaPackageUtil;
using Xunit;

namespace ElvaRia.Tests.WorkspaceComponents
{
    /// <summary>Workspace asset records, their XML, and the copies in the workspace share (031).</summary>
    public class WorkspaceTests : IDisposable
    {
        readonly string _bin = Path.Combine(Path.GetTempPath(), "t031_" + Guid.NewGuid().ToString("N"));
        readonly IWorkspaceContentManager _manager;

        public WorkspaceTests()
        {
            _manager = WorkspaceContentManagerFactory.CreateLocalManager(new ServiceContainer(), _bin);
        }

        public void Dispose()
        {
            try { Directory.Delete(_bin, true); } catch { }
        }

        static WorkspaceAsset Asset(string id, string title, string version, params int[] imports)
        {
            var asset = new WorkspaceAsset { Id = id, Title = title, Description = "D", CategoryName = "Science", Version = version };
            foreach (int import in imports)
                asset.InstalledAssets.Add(new WorkspaceInstalledAsset { Id = import, CreationTime = new DateTime(2019, 2, 3) });
            return asset;
        }

        string Record(string name)
        {
            return Path.Combine(_bin, "Cache", "PushTo", "Workspace", "Asset", name + ".xml");
        }

        [Fact]
        public void SaveAssetInfo_GetAssetInfoGivesItBackUnderTheNormalisedGuid()
        {
            Guid id = Guid.NewGuid();
            _manager.SaveAssetInfo(Asset(id.ToString(), "Cells", "2.0", 3));

            Assert.True(File.Exists(Record(id.ToString("N").ToUpper())));
            WorkspaceAsset got = _manager.GetAssetInfo(id.ToString("N"));
            Assert.Equal(new object[] { id.ToString(), "Cells", "D", "Science", "2.0" }, new object[] { got.Id, got.Title, got.Description, got.CategoryName, got.Version });
            Assert.Equal(new DateTime(2019, 2, 3), got.InstalledAssets.Single().CreationTime);
            Assert.Same(got, got.InstalledAssets.Single().Asset);
            Assert.Equal(new[] { "Cells" }, _manager.GetAllAssetInfo().Select(a => a.Title));
        }

        [Fact]
        public void SaveAssetInfo_MergesTheSameAssetInAnyIdFormAndAddsAnotherTitle()
        {
            Guid id = Guid.NewGuid();
            _manager.SaveAssetInfo(Asset(id.ToString(), "Cells", "1.0", 3));
            _manager.SaveAssetInfo(Asset(id.ToString("N").ToUpper(), "Cells", "3.0", 3, 4));
            _manager.SaveAssetInfo(Asset(id.ToString(), "Atoms", "1.0", 5));

            WorkspaceAsset got = _manager.GetAssetInfo(id.ToString());
            Assert.Equal("3.0", got.Version);
            Assert.Equal(new[] { 3, 4 }, got.InstalledAssets.Select(i => i.Id));
            Assert.Equal(2, File.ReadAllText(Record(id.ToString("N").ToUpper())).Split(new[] { "<Asset " }, StringSplitOptions.None).Length - 1);

            Guid other = Guid.NewGuid();
            _manager.SaveAssetInfo(Asset(other.ToString("N"), "Cells", "1.0", 3));
            _manager.SaveAssetInfo(Asset(other.ToString(), "Cells", "2.0", 3));
            Assert.Equal(1, File.ReadAllText(Record(other.ToString("N").ToUpper())).Split(new[] { "<Asset " }, StringSplitOptions.None).Length - 1);
        }

        [Fact]
        public void AssetXml_DefaultsDropsAndErrors()
        {
            Directory.CreateDirectory(Path.GetDirectoryName(Record("x")));
            File.WriteAllText(Record("Film-1"), "<Assets><Asset id='Film-1'><Imports><Import id='0' /><Import /><Import id='7' importTime='2019-01-01' /><Import id='7' importTime='2020-01-01' /></Imports></Asset></Assets>");
            WorkspaceAsset got = _manager.GetAssetInfo("Film-1");
            Assert.Equal("1.0", got.Version);
            Assert.Equal(new DateTime(2019, 1, 1), got.InstalledAssets.Single(i => i.Id == 7).CreationTime);
            Assert.Single(got.InstalledAssets);

            File.WriteAllText(Record("Film-2"), "<Assets><Asset id='Film-2' title='T'><Imports><Import id='a' /></Imports></Asset></Assets>");
            Assert.Throws<FormatException>(() => _manager.SaveAssetInfo(new WorkspaceAsset { Id = "Film-2", Title = "T", InstalledAssets = { new WorkspaceInstalledAsset { Id = 1 } } }));
            File.WriteAllText(Record("Film-3"), "<Assets><Asset id='Film-3'><Imports><Import id='1' importTime='soon' /></Imports></Asset></Assets>");
            Assert.Throws<FormatException>(() => _manager.GetAssetInfo("Film-3"));
            File.WriteAllText(Record("Film-4"), "");
            Assert.Null(_manager.GetAssetInfo("Film-4"));

            Assert.Equal(new[] { "Film-1" }, _manager.GetAllAssetInfo().Select(a => a.Id));
        }

        [Fact]
        public void SaveAssetToShare_CopiesThePackage_AndUpdateWorkingFolderItemRecomputesChecksums()
        {
            Directory.CreateDirectory(_bin);
            string clk = Path.Combine(_bin, "in.clk");
            byte[] video = Enumerable.Range(0, 70000).Select(i => (byte)(i * 3)).ToArray();
            string checksum = ClkFile.Write(clk, "Cells", video);
            Assert.False(_manager.AssetExists("FILM-123"));

            _manager.SaveAssetToShare(Asset("FILM-123", "Cells", "1.0"), clk, false, null, "mine");

            Assert.True(_manager.AssetExists("FILM-123"));
            string xml = Path.Combine(_bin, "Shared", "Workspace", "FILM-123.xml");
            CLK item = CLK.LoadXml(xml);
            Assert.Equal(8379L, item.LocalRefFactor);
            Assert.Equal("mine", item.Comment);
            string copy = Path.Combine(_bin, "Shared", "Workspace", "FILM-123", checksum + ".mp4");
            Assert.NotEqual(video, File.ReadAllBytes(copy));

            item.Chapters.Single().Checksum = "OLD";
            item.Chapters.Add(new CLKChapter { Path = @"FILM-123\missing.mp4", Checksum = "KEEP" });
            item.Save(xml);
            _manager.UpdateWorkingFolderItem("FILM-123");

            item = CLK.LoadXml(xml);
            Assert.Equal(new[] { checksum.ToUpper(), "KEEP" }, item.Chapters.Select(c => c.Checksum));
            Assert.NotEqual(video, File.ReadAllBytes(copy));
            new CvCrypto().DecryptFile(copy);
            Assert.Equal(video, File.ReadAllBytes(copy));
        }

        [Fact]
        public void SaveAssetMetadataToShare_WritesTheClkWithTheOwnContentFactor()
        {
            using (var package = new ClkPackage { Title = "Cells" })
            {
                package.Chapters.Add(new ClkPackage.Chapter { Number = 1, Checksum = "EF", Extension = ".mp4", Time = 30 });
                _manager.SaveAssetMetadataToShare(package, "FILM-9", "c");
            }
            CLK item = CLK.LoadXml(Path.Combine(_bin, "Shared", "Workspace", "FILM-9.xml"));
            Assert.Equal(8379L, item.LocalRefFactor);
            Assert.Equal(@"FILM-9\EF.mp4", item.Chapters.Single().Path);
            Assert.True(_manager.AssetExists("FILM-9"));
        }
    }
}
