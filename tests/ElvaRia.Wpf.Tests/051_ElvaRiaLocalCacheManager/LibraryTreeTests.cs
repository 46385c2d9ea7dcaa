using System.ComponentModel.Design;
using System.Linq;
using ElvaRia.Data.Local;
using ElvaRia.LocalCache.Manager.Controllers;
using ElvaRia.LocalCache.Manager.DataAccess;
using ElvaRia.LocalCache.Manager.Interfaces;
using ElvaRia.LocalCache.Manager.ModelControllers;
using ElvaRia.LocalCache.Manager.Models;
using ElvaRia.LocalCache.Manager.Resources;
using ElvaRia.LocalCache.Manager.ViewModelControllers;
using ElvaRiaPackageUtil;
using Xunit;

namespace ElvaRia.Tests.LocalCacheManager
{
    /// <summary>
    /// The local-cache manager's library tree (CvdbDataReader + LibraryDataManager + model controllers) on an
    /// in-memory library: Jet does not run here.
    /// </summary>
    public class LibraryTreeTests
    {
        private static ElvaRiaVideo.CV_VideosRow Video(ElvaRiaVideo ds, int id, int category, int type, string title)
        {
            var row = ds.CV_Videos.NewCV_VideosRow();
            row.ID = id; row.CategoryID = category; row.ObjectTypeID = type; row.VideoTitle = title;
            ds.CV_Videos.AddCV_VideosRow(row);
            return row;
        }

        internal static LibraryCategory LoadTree()
        {
            var source = new DirectLibraryDataSource(null);
            var ds = source.RawData;
            var cat = ds.CV_Categories.NewCV_CategoriesRow();
            cat.ID = 2; cat.ParentID = 0; cat.CategoryTitle = "Music";
            ds.CV_Categories.AddCV_CategoriesRow(cat);
            Video(ds, 10, 2, 1, "Zulu concert").HomeURL = "http://127.0.0.1/player/?p=TC1&a=false";
            Video(ds, 11, 2, 3, "Anthem");
            Video(ds, 12, 2, 4, "Pictures");
            foreach (var n in new[] { 2, 1 })
            {
                var ch = ds.CV_VideoChapters.NewCV_VideoChaptersRow();
                ch.ID = 100 + n; ch.VideoID = 10; ch.ChapterNumber = n; ch.ChapterTitle = "Part " + n;
                ch.FileSize = 2048; ch.Checksum = "c" + n; ch.FileExtension = ".mp4";
                ds.CV_VideoChapters.AddCV_VideoChaptersRow(ch);
            }
            var au = ds.CV_AudioChapters.NewCV_AudioChaptersRow();
            au.ID = 200; au.AudioID = 11; au.ChapterNumber = 1; au.ChapterTitle = "Verse"; au.FileSize = 1; au.Checksum = "a"; au.FileExtension = ".mp3";
            ds.CV_AudioChapters.AddCV_AudioChaptersRow(au);
            ds.AcceptChanges();

            var services = new ServiceContainer();
            services.AddService(typeof(ICvdbDataReader), new CvdbDataReader(services, source));
            services.AddService(typeof(LibraryCategoryController), new LibraryCategoryController(services));
            services.AddService(typeof(LibraryVideoController), new LibraryVideoController(services));
            services.AddService(typeof(LibraryChapterController), new LibraryChapterController(services));
            var root = (LibraryCategory)((IModelController)services.GetService(typeof(LibraryCategoryController))).CreateModel(
                new LibraryCategoryController.Parameter { Id = Constants.ROOT_CATEGORY_ID, ParentId = -1, Title = "Library" });
            ILibraryDataManager manager = new LibraryDataManager(services);
            manager.LoadLibraryData(new LibraryDataManagerParameter { RootLibraryCategoryModel = root });
            return root;
        }

        [Fact]
        public void LoadsCategoriesVideosAndChaptersIntoTheModelTree()
        {
            var music = Assert.Single(LoadTree().LibraryCategories);
            Assert.Equal("Music", music.Title);
            // Only object types 1 (video) and 3 (audio) are listed, sorted by title.
            Assert.Equal(new[] { "Anthem", "Zulu concert" }, music.LibraryVideos.Select(v => v.Title));
            var video = music.LibraryVideos[1];
            Assert.True(video.IsVideoObject);
            Assert.Equal("TC1", video.TrackingCode);
            Assert.Equal(new[] { 101, 102 }, video.LibraryChapters.Select(c => c.Id));
            Assert.Equal(2048L * 1024, video.LibraryChapters[0].ApproximateSize);
            // An audio record takes its chapters from CV_AudioChapters.
            Assert.Equal(200, Assert.Single(music.LibraryVideos[0].LibraryChapters).Id);
        }

        [Fact]
        public void TreeNodes_AreCheckableWhileAVideoCanStillBeDownloaded()
        {
            var music = LoadTree().LibraryCategories[0];
            var anthem = music.LibraryVideos[0];
            var zulu = music.LibraryVideos[1];
            ILibraryTreeNodeDisplayController display = new LibraryTreeNodeDisplayController(null);
            Assert.True(display.IsCheckable(music));
            // Without a tracking code a video has no online link: disabled, and the status says so.
            Assert.False(display.IsEnabled(anthem));
            Assert.Equal(TextStrings.NoLinkMessage, TextUtil.GetMessage(anthem));
            zulu.Selected = true;
            Assert.Equal(TextStrings.ReadyToDownloadMessage, TextUtil.GetMessage(zulu));
            zulu.Downloaded = true;
            Assert.False(display.IsCheckable(music));
        }

        [Fact]
        public void DownloadTakesOnlyExplicitlySelectedVideos_ChildCategoriesFirst()
        {
            var root = LoadTree();
            var music = root.LibraryCategories[0];
            var own = new LibraryVideo { Id = 30, Title = "Alpha", Selected = true };
            root.LibraryVideos.Add(own);
            root.LibraryVideos.Add(new LibraryVideo { Id = 31, Title = "Beta", Selected = null });
            music.LibraryVideos[0].Selected = false;
            music.LibraryVideos[1].Selected = true;
            Assert.Equal(new[] { music.LibraryVideos[1], own }, root.GetSelectedVideos());
        }

        [Fact]
        public void GetModelCreatesAMissingCategory()
        {
            IModelController controller = new LibraryCategoryController(null);
            var category = (LibraryCategory)controller.GetModel(new LibraryCategoryController.Parameter { Id = 7 });
            Assert.Equal(7, category.Id);
            Assert.Same(category, controller.CreateModel(new LibraryCategoryController.Parameter { Id = 7 }));
        }

        [Fact]
        public void GetModelCreatesAMissingChapterOrVideo()
        {
            IModelController chapters = new LibraryChapterController(null);
            var chapter = (LibraryChapter)chapters.GetModel(new LibraryChapterController.Parameter { Id = 8, ParentId = 3 });
            Assert.Equal(8, chapter.Id);
            Assert.Same(chapter, chapters.CreateModel(new LibraryChapterController.Parameter { Id = 8 }));
            IModelController videos = new LibraryVideoController(null);
            var video = (LibraryVideo)videos.GetModel(new LibraryVideoController.Parameter { Id = 9, ParentId = 2 });
            Assert.Equal(9, video.Id);
            Assert.Same(video, videos.CreateModel(new LibraryVideoController.Parameter { Id = 9 }));
        }

        [Fact]
        public void SizeTextUsesTheLargestUnitBelow1024()
        {
            TextUtil.ConvertSizeToUnit(1500000, out double size, out string unit);
            Assert.Equal(1.43, size);
            Assert.Equal("MB", unit);
            TextUtil.ConvertSizeToUnit(1, out size, out unit);
            Assert.Equal("byte", unit);
        }
    }
}
