using System;
using System.IO;
using System.Linq;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Data;
using ElvaRia.Upload.Components.Data.Schedule;
using ElvaRia.Upload.Components.Net;
using ElvaRia.Upload.Components.Net.Download;
using ElvaRia.Upload.Components.Scheduler;
using Microsoft.Win32;
using Xunit;

namespace ElvaRia.Tests.UploadComponents
{
    /// <summary>
    /// Links and paths, the weekly upload schedule, the download schedule and the content sanitising.
    /// </summary>
    [Collection("ElvaRiaLibraryRegistry")]
    public class LinksAndPathsTests
    {
        [Fact]
        public void Wireless_links_point_at_the_cache_server_player()
        {
            using (var links = new LinkController())
            {
                Assert.Equal("http://cache1:9053/Player.htm?42", links.GenerateWirelessLink(42, LinkType.Wireless, "cache1"));
                Assert.Equal("<script src=\"http://cache1:9053/e.js?42\"></script>",
                    links.GenerateWirelessLink(42, LinkType.Wireless | LinkType.LINKFLAG_WIRELESS_EMBED, "cache1"));
            }
            Assert.Equal("ab-12", LinkController.GetTrackingCode("http://h/v?p=ab-12&a=false"));
            Assert.Equal("http://lib:9053", HostInfoManager.GetHostUrl("lib", 9053));
        }

        [Fact]
        public void The_autoplay_option_rewrites_the_a_parameter()
        {
            using (new RegistryValues(@"SOFTWARE\ElvaRia\ElvaRia Home", "DisableOnlineVideoAutoPlay"))
            using (var links = new LinkController())
            {
                links.AutoPlayEnabled = false;
                Assert.Equal("x?p=7&a=false", links.GetDirectLinkWithAutoStartStartus("x?p=7&a=true"));
                Assert.Equal("x?p=7&a=false", links.GetDirectLinkWithAutoStartStartus("x?p=7"));
                links.AutoPlayEnabled = true;
                Assert.Equal("x?p=7", links.GetDirectLinkWithAutoStartStartus("x?p=7&a=false"));
                Assert.Equal("<iframe src=\"x?p=7\"></iframe>", links.GetEmbeddedLinkWithAutoStartStatus("<iframe src=\"x?p=7&a=true\"></iframe>"));
            }
        }

        [Fact]
        public void Cache_and_converted_file_paths_carry_checksum_and_location()
        {
            string root = Path.Combine(Path.GetTempPath(), "lib") + Path.DirectorySeparatorChar;
            string cached = CacheFileUtility.GetVideoLocalCacheFilePath(root, "abc", "720");
            Assert.EndsWith("CV_abc_MP4_720.cache", cached);
            Assert.Equal("720", CacheFileUtility.ParseLocalCacheFileResolution(cached));
            Assert.EndsWith("CV_abc_MP4_480.cache", FilePathFinder.GetCachedFilePath(root, "abc", DataLocations.MP4_480));
            Assert.EndsWith(@"Converted Files\abc_Normal.wmv", FilePathFinder.GetConvertedFilePath(root, "abc", DataLocations.Normal));
            Assert.EndsWith(@"Converted Files\abc.mp4", FilePathFinder.GetConvertedFilePath(root, "abc", DataLocations.ALL));
        }

        [Fact]
        public void Online_text_is_sanitised()
        {
            Assert.Equal("a\tbc", CvSanitizer.RemoveAsciiControlCharacters("a\tb\u0007c"));
            Assert.Equal("Caf au lait\r\n", CvSanitizer.RemoveNonAsciiEscape("Café au lait\r\n"));
        }
    }

    [Collection("ElvaRiaLibraryRegistry")]
    public class ScheduleTests
    {
        [Fact]
        public void The_weekly_schedule_round_trips_through_its_XML_file()
        {
            using (var dir = new TempDir())
            {
                var settings = new ScheduleSettings { Frequency = ScheduleFrequency.WeekdaysAndWeekends };
                settings.ScheduleItems[DayOfWeek.Monday].StartTime = DateTime.Today.AddHours(18.5);
                settings.ScheduleItems[DayOfWeek.Monday].Duration = 3;
                using (var manager = new ScheduleManager())
                {
                    manager.SetScheduleSettings(settings, dir.File("schedule.xml"));
                    var read = manager.GetScheduleSettings(dir.File("schedule.xml"));
                    Assert.Equal(ScheduleFrequency.WeekdaysAndWeekends, read.Frequency);
                    Assert.Equal(DateTime.Today.AddHours(18.5), read.ScheduleItems[DayOfWeek.Monday].StartTime);
                    Assert.Equal(3, read.ScheduleItems[DayOfWeek.Monday].Duration);
                }
                Assert.Contains("1110", File.ReadAllText(dir.File("schedule.xml")));
            }
        }

        [Fact]
        public void Start_times_are_stored_as_minutes_after_midnight()
        {
            Assert.Equal(1110, ScheduleManager.GetStartTimeXmlValue(new DateTime(2020, 5, 1, 18, 30, 45)));
            Assert.Equal(DateTime.Today.AddDays(1).AddHours(1), ScheduleManager.GetStartTimeValue(1500));
        }

        [Fact]
        public void The_nightly_download_schedule_runs_from_6pm_to_7am()
        {
            var evening = SchedulerUtility.GetSchedule(ScheduleType.Nightly, new DateTime(2020, 5, 1, 20, 0, 0));
            Assert.Equal(new DateTime(2020, 5, 1, 18, 0, 0), evening.StartTime);
            Assert.Equal(new DateTime(2020, 5, 2, 7, 0, 0), evening.FinishTime);
            var morning = SchedulerUtility.GetSchedule(ScheduleType.Nightly, new DateTime(2020, 5, 2, 6, 0, 0));
            Assert.Equal(new DateTime(2020, 5, 1, 18, 0, 0), morning.StartTime);

            SchedulerUtility.UpdateSchedule(ScheduleApplicationName.ElvaRiaLC_DownloadManager, morning);
            try
            {
                Assert.Equal(ScheduleType.Nightly, SchedulerUtility.LoadSchedule(ScheduleApplicationName.LocalCacheDownloadManager).ScheduleOption);
            }
            finally
            {
                using (var key = Registry.LocalMachine.OpenSubKey(@"SOFTWARE\ElvaRia\Scheduler\" + ScheduleApplicationName.LocalCacheDownloadManager, true))
                    key.DeleteValue("ScheduleOption");
            }
            Assert.Equal(ScheduleType.AllTime, SchedulerUtility.LoadSchedule(ScheduleApplicationName.LocalCacheDownloadManager).ScheduleOption);
        }
    }

    [Collection(WsAdminCollection.Name)]
    public class VideoDownloadTests
    {
        private readonly WsAdminFixture fx;

        public VideoDownloadTests(WsAdminFixture fx) { this.fx = fx; }

        [Fact]
        public void VideoDownloader_saves_the_online_file()
        {
            var content = Enumerable.Range(0, 50000).Select(i => (byte)i).ToArray();
            File.WriteAllBytes(Path.Combine(fx.StandIn.Data.FilesDirectory, "v.mp4"), content);
            using (var dir = new TempDir())
            {
                bool finished = false;
                using (var downloader = new VideoDownloader(fx.StandIn.BaseUri + "files/v.mp4", dir.File("v.mp4")))
                {
                    downloader.DownloadFinished += (s, e) => finished = true;
                    downloader.Execute();
                    Assert.Null(downloader.Error);
                }
                Assert.True(finished);
                Assert.Equal(content, File.ReadAllBytes(dir.File("v.mp4")));
            }
        }
    }
}
