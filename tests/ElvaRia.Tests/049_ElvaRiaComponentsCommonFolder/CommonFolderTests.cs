using System;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using System.Xml.Linq;
using ElvaRia.Components.CommonFolder;
using ElvaRia.Components.CommonFolder.Controllers;
using ElvaRia.Components.CommonFolder.Models;
using ElvaRia.Components.Configuration;
using ElvaRia.Data.Local;
using ElvaRia.Tests.SharedLibraries;
using ElvaRiaPackageUtil;
using Xunit;

namespace ElvaRia.Tests.CommonFolder
{
    /// <summary>Shared-folder copy and metadata, the CLK file and the import into the library (049).</summary>
    public class ShareTests : IDisposable
    {
        readonly string _dir = Path.Combine(Path.GetTempPath(), "t049_" + Guid.NewGuid().ToString("N"));
        readonly byte[] _video = Enumerable.Range(0, 70000).Select(i => (byte)(i * 7)).ToArray();

        public ShareTests()
        {
            Directory.CreateDirectory(_dir);
        }

        public void Dispose()
        {
            try { Directory.Delete(_dir, true); } catch { }
        }

        string Write(string name, byte[] data)
        {
            string path = Path.Combine(_dir, name);
            File.WriteAllBytes(path, data);
            return path;
        }

        /// <summary>A library record: an encrypted chapter with a subtitle, a plain resource and a cover.</summary>
        ClkPackage Package(params int[] chapterTimes)
        {
            var package = new ClkPackage { Title = "Lesson\u0007 One", Producer = "P", Publisher = "Pub" };
            foreach (string tag in new[] { "math", "", "math", "science" })
                package.Tags.Add(new CvTag { Name = tag });
            int n = 1;
            foreach (int time in chapterTimes)
            {
                string chapter = Write("src" + n + ".mp4", _video);
                new CvCrypto().EncryptFile(chapter);
                package.Chapters.Add(new ClkPackage.Chapter
                {
                    Number = n, Title = "Part " + n, Path = chapter, Extension = ".mp4", Size = _video.Length, Time = time,
                    SubtitleFile = new ClkPackage.ChapterSubtitle { Path = Write("src" + n + ".srt", new byte[] { 49 }), Size = 1 },
                });
                n++;
            }
            package.Resources.Add(new ClkPackage.Resource { Title = "Notes", Path = Write("notes.pdf", new byte[] { 1, 2, 3 }), Extension = ".pdf", Size = 3 });
            package.CoverImage = new ClkPackage.AttachedFile { Path = Write("cover.jpg", new byte[] { 9, 9 }), Extension = ".jpg", Size = 2, Location = 0 };
            return package;
        }

        ImportContext Context(ClkPackage package, string baseName = "Lesson")
        {
            return new ImportContext { Package = package, BinaryDirPath = Path.Combine(_dir, "lib"), ShareFolderName = "dvr", BaseName = baseName, LocalRefFactor = 8379 };
        }

        [Fact]
        public void CopyPackageToShare_WritesEncryptedChaptersFilesAndClkUnderAUniqueName()
        {
            string first, second;
            using (var importer = new ShareDataImporter(null))
            {
                first = importer.CopyPackageToShare(Context(Package(59)));
                second = importer.CopyPackageToShare(Context(Package(59)));
            }

            string share = Path.Combine(_dir, "lib", "Shared", "dvr");
            Assert.Equal(Path.Combine(share, "Lesson"), first);
            Assert.Equal(Path.Combine(share, "Lesson(1)"), second);

            CLK clk = CLK.LoadXml(first + ".xml");
            Assert.Equal("Lesson One", clk.Title);
            Assert.Equal("1 Minute", clk.Duration);
            Assert.Equal("math;science", clk.Tags);
            CLKChapter chapter = clk.Chapters.Single();
            string copy = Path.Combine(share, chapter.Path.Replace('\\', '/'));
            Assert.Equal(Path.Combine(first, chapter.Checksum + ".mp4"), copy);
            Assert.NotEqual(_video, File.ReadAllBytes(copy));
            new CvCrypto().DecryptFile(copy);
            Assert.Equal(_video, File.ReadAllBytes(copy));
            Assert.True(File.Exists(Path.Combine(first, chapter.Checksum + ".srt")));
            Assert.True(File.Exists(Path.Combine(share, clk.Resources.Single().Path.Replace('\\', '/'))));
            Assert.True(File.Exists(Path.Combine(share, clk.CoverImage.Replace('\\', '/'))));
        }

        [Fact]
        public void CopyPackageMetadataToShare_ListsOnlyItemsWithAChecksum()
        {
            ClkPackage package = Package(3000, 2430);
            package.Chapters[0].Checksum = "AB";
            using (var importer = new ShareDataImporter(null))
            {
                importer.CopyPackageMetadataToShare(Context(package));
            }

            CLK clk = CLK.LoadXml(Path.Combine(_dir, "lib", "Shared", "dvr", "Lesson.xml"));
            Assert.Equal(@"Lesson\AB.mp4", clk.Chapters.Single().Path);
            Assert.Empty(clk.Resources);
            Assert.Null(clk.CoverImage);
            Assert.Equal("1 Hour 31 Minutes", clk.Duration);
            Assert.False(Directory.Exists(Path.Combine(_dir, "lib", "Shared", "dvr", "Lesson")));
        }

        [Fact]
        public void CopyPackageToShare_CanceledDisplayerLeavesNothingOnDisk()
        {
            var services = new ServiceContainer();
            services.AddService(typeof(IDisplayer), new EmptyDisplayer { Status = DisplayStatus.Canceled });
            using (var importer = new ShareDataImporter(services))
            {
                Assert.Throws<OperationCanceledException>(() => importer.CopyPackageToShare(Context(Package(5))));
            }
            Assert.False(Directory.Exists(Path.Combine(_dir, "lib")));
        }

        [Fact]
        public void InvalidNamesAreRefused()
        {
            Assert.Equal("ab", ShareDataImporter.GetFileName("a/b\0"));
            Assert.Throws<Exception>(() => ShareDataImporter.GetFileName("/"));
            using (var importer = new ShareDataImporter(null))
            {
                Assert.Equal("Base name is not valid.", Assert.Throws<Exception>(() => importer.CopyPackageToShare(Context(Package(5), "a/b"))).Message);
                ImportContext context = Context(Package(5));
                context.ShareFolderName = "d\0vr";
                Assert.Equal("Share folder name is not valid.", Assert.Throws<Exception>(() => importer.CopyPackageToShare(context)).Message);
            }
        }

        [Fact]
        public void Clk_SaveLoad_RefusesChangedOrMissingMetadata()
        {
            string path = Path.Combine(_dir, "a.xml");
            var clk = new CLK { Title = "T", Producer = "P", Publisher = "Q", BroadcastDate = new DateTime(2020, 1, 2) };
            clk.Chapters.Add(new CLKChapter { Path = @"a\1.mp4", Checksum = "1", Duration = 4 });
            clk.Save(path);
            Assert.False(clk.IsDirty);
            clk.Title = "Unsaved";
            Assert.ThrowsAny<IOException>(() => clk.Save(Path.Combine(_dir, "missing", "b.xml")));
            Assert.True(clk.IsDirty);
            Assert.Equal(path, clk.BaseUrl);
            CLK loaded = CLK.LoadXml(path);
            Assert.Equal(new DateTime(2020, 1, 2), loaded.BroadcastDate);
            Assert.Equal(4, loaded.Chapters.Single().Duration);

            XElement xml = XElement.Load(path);
            xml.SetAttributeValue("title", "Changed");
            xml.Save(path);
            Assert.Equal("Xml data is corrupted.", Assert.Throws<Exception>(() => CLK.LoadXml(path)).Message);

            xml.Elements().First(e => e.Name.LocalName == "metadata").Remove();
            xml.Save(path);
            Assert.Equal("Meta data is missing.", Assert.Throws<Exception>(() => CLK.LoadXml(path)).Message);
        }

        [Fact]
        public void Clk_RequiresTitleProducerAndPublisher()
        {
            var clk = new CLK { Title = "T", Producer = "P", Publisher = "Q" };
            IDataErrorInfo info = clk;
            Assert.Null(info.Error);
            clk.Producer = "";
            Assert.Equal("Producer is required.", info["Producer"]);
            Assert.Equal("Producer is required.", info.Error);
        }

        sealed class Library : ILibraryDataSource
        {
            public string DatabaseFilePath { get; set; }
            public string BinaryDirPath { get; set; }
            public ElvaRiaVideo RawData { get; } = new ElvaRiaVideo();
            public void LoadLibraryContent() { }
        }

        CLK SharedClk()
        {
            string folder;
            using (var importer = new ShareDataImporter(null))
            {
                folder = importer.CopyPackageToShare(Context(Package(59)));
            }
            return CLK.LoadXml(folder + ".xml");
        }

        [Fact]
        public void ExportToLibrary_StopsAtTheJetDatabaseBeforeMovingFiles()
        {
            CLK clk = SharedClk();
            var library = new Library { DatabaseFilePath = Path.Combine(_dir, "CVDB.mdb"), BinaryDirPath = Path.Combine(_dir, "lib") + "/" };
            using (var exporter = new ShareDataExporter(null))
            {
                Assert.Throws<NotImplementedException>(() => exporter.ExportToLibrary(clk, 1, library)); // Mono has no OleDb
            }
            Assert.True(File.Exists(clk.BaseUrl));
            Assert.False(Directory.Exists(Path.Combine(_dir, "lib", "Files")));
        }

        static object Call(object target, string method, params object[] args)
        {
            try
            {
                return target.GetType().GetMethod(method, BindingFlags.Instance | BindingFlags.NonPublic).Invoke(target, args);
            }
            catch (TargetInvocationException ex)
            {
                throw ex.InnerException;
            }
        }

        /// <summary>The export's steps before and after the Jet write, on an in-memory library.</summary>
        [Fact]
        public void ExportSteps_FillThePackageFromTheLibraryAndMoveTheFiles()
        {
            CLK clk = SharedClk();
            clk.Series = "SCIENCE";
            clk.Tags = "b;a;;b";
            var library = new Library { BinaryDirPath = Path.Combine(_dir, "lib") + "/" };
            var category = library.RawData.CV_Categories.NewCV_CategoriesRow();
            category.ID = 4; category.CategoryTitle = "Cat"; category.PermissionValue = 6;
            library.RawData.CV_Categories.AddCV_CategoriesRow(category);
            var series = library.RawData.CV_Series.NewCV_SeriesRow();
            series.ID = 8; series.SeriesTitle = "Science";
            library.RawData.CV_Series.AddCV_SeriesRow(series);

            using (var exporter = new ShareDataExporter(null))
            using (var package = new ClkPackage())
            {
                Call(exporter, "LoadCategoryInfo", package, 4, library);
                Call(exporter, "LoadClkDetails", clk, package, library);
                Call(exporter, "SetPermissionValue", package, 4, library);
                Assert.Equal("Cat", package.Category.Title);
                Assert.Equal(8, package.SeriesID);
                Assert.Equal(new[] { "a", "b" }, package.Tags.Select(t => t.Name));
                ClkPackage.Chapter chapter = package.Chapters.Single();
                Assert.Equal(6, chapter.Permission);
                Assert.True(chapter.SubtitleAvailable);

                chapter.ID = 12; chapter.Extension = ".mp4";
                package.Resources.Single().ID = 13; package.Resources.Single().Extension = ".pdf";
                foreach (string sub in new[] { "Files", "Subtitles", "Resources" })
                    Directory.CreateDirectory(Path.Combine(_dir, "lib", sub));
                Call(exporter, "MoveFilesToLibrary", clk, package, library);
                Call(exporter, "CleanClkFile", clk);
            }
            Assert.True(File.Exists(Path.Combine(_dir, "lib", "Files", "12.mp4")));
            Assert.True(File.Exists(Path.Combine(_dir, "lib", "Subtitles", "12.srt")));
            Assert.True(File.Exists(Path.Combine(_dir, "lib", "Resources", "13.pdf")));
            Assert.False(File.Exists(clk.BaseUrl));
            Assert.False(Directory.Exists(Path.Combine(_dir, "lib", "Shared", "dvr", "Lesson")));
        }

        [Fact]
        public void ExportToLibrary_RefusesOutsideOrLockedFilesBeforeWriting()
        {
            var library = new Library { DatabaseFilePath = Path.Combine(_dir, "CVDB.mdb"), BinaryDirPath = _dir + "/" };
            Directory.CreateDirectory(Path.Combine(_dir, "pkg"));
            var clk = new CLK { BaseUrl = Path.Combine(_dir, "pkg", "a.xml") };
            clk.Chapters.Add(new CLKChapter { Path = @"..\x.mp4" });
            using (var exporter = new ShareDataExporter(null))
            {
                Assert.Contains("not located inside", Assert.Throws<IOException>(() => exporter.ExportToLibrary(clk, 1, library)).Message);

                clk.Chapters[0].Path = "x.mp4";
                Assert.Throws<IOException>(() => exporter.ExportToLibrary(clk, 1, library));   // listed, but missing
                Assert.False(File.Exists(Path.Combine(_dir, "pkg", "x.mp4")));
                using (File.Open(Path.Combine(_dir, "pkg", "x.mp4"), FileMode.Create, FileAccess.ReadWrite, FileShare.None))
                {
                    Assert.Contains("used by another process", Assert.Throws<IOException>(() => exporter.ExportToLibrary(clk, 1, library)).Message);
                }
            }
            Assert.Equal(new[] { "pkg" }, Directory.GetFileSystemEntries(_dir).Select(Path.GetFileName));
        }
    }

    /// <summary>Folder descriptors read their names from resources and their switches from settings.</summary>
    [Collection("ElvaRia configuration registry")]
    public class FolderTests : IDisposable
    {
        readonly RegistrySnapshot _library = new RegistrySnapshot(CConfigTests.Root + "Library");

        public void Dispose()
        {
            _library.Restore();
        }

        [Fact]
        public void Folders_GiveNamePathAndSwitch()
        {
            Assert.Equal("Recorder", DVRFolder.Instance.Name);
            Assert.Equal("dvr", DVRFolder.Instance.Path);
            Assert.Equal(global::ElvaRia.Settings.Default.EnableRecorder, DVRFolder.Instance.IsEnabled);
            Assert.Equal("Media", RootFolder.Instance.Name);
            Assert.Equal("24/7", _247Folder.Instance.Name);

            CConfig.Library.EnableNewExchange = false;
            Assert.False(ExchangeFolder.Instance.IsEnabled);
            CConfig.Library.EnableNewExchange = true;
            Assert.Equal(global::ElvaRia.Settings.Default.EnableExchange, ExchangeFolder.Instance.IsEnabled);
        }
    }

    public class ClkAddedNoticeTests
    {
        [Fact]
        public void AddClk_RaisesAddedThroughTheIpcService()
        {
            RemoteService.Instance.InitializeService();
            try
            {
                CLKAddedEventArgs got = null;
                var done = new ManualResetEventSlim();
                EventHandler<CLKAddedEventArgs> handler = (s, e) => { got = e; done.Set(); };
                RemoteService.Instance.Added += handler;
                SharedFolderService.AddCLK(DVRFolder.Instance, new CLK { BaseUrl = Path.Combine(Path.GetTempPath(), "Lesson.xml") });
                Assert.True(done.Wait(10000));
                RemoteService.Instance.Added -= handler;
                Assert.Equal("Recorder", got.Folder);
                Assert.Equal("Lesson.xml", got.FileName);
            }
            finally
            {
                RemoteService.Instance.UninitalizeSerivce();
            }
        }
    }
}
