using System;
using System.Collections.Generic;
using System.Data;
using System.IO;
using System.Linq;
using System.Text.RegularExpressions;
using System.Windows.Forms;
using ElvaRia.Cache.Manager;
using ElvaRia.Cache.Manager.Classes;
using ElvaRia.Cache.Manager.Classes.Controllers;
using ElvaRiaPackageUtil;
using Xunit;
using Manager = ElvaRia.Cache.Manager.CacheManager;
using static ElvaRia.Tests.CacheManager.FormDriver;

namespace ElvaRia.Tests.CacheManager
{
    /// <summary>
    /// The Wireless manager's jobs below its form: logs, log index, wireless links, cache clean-up, progress counts,
    /// home users and the licence refusals, on a temp library server. Jet-backed lists and tables are given in memory.
    /// </summary>
    [Collection("ElvaRiaLibraryRegistry")]
    public class WirelessJobsTests
    {
        private static string[] Lines(RichTextBox box)
        {
            return box.Text.Split(new[] { '\r', '\n' }, StringSplitOptions.RemoveEmptyEntries);
        }

        [Fact]
        public void The_general_and_conversion_logs_show_the_file_and_follow_what_is_appended()
        {
            using (var scope = new WirelessScope())
            {
                string general = scope.Write("general.txt", "Home service started\r\n");
                string conversion = scope.Write("conversion.txt", "Converting 1\r\n");
                using (var schedule = new ScheduleControl(general))
                using (var viewer = new ConversionLogViewer(conversion))
                {
                    File.AppendAllText(general, "Online upload done\r\n");
                    schedule.PopulateLog(general);
                    File.AppendAllText(conversion, "Converting 2\r\n");
                    viewer.PopulateLog(conversion);
                    Assert.Equal(new[] { "Wireless service started", "Wireless upload done" }, Lines(Member<RichTextBox>(schedule, "m_rtbGeneralLog")));
                    Assert.Equal(new[] { "Converting 1", "Converting 2" }, Lines(Member<RichTextBox>(viewer, "m_rtbConversionLog")));
                }
            }
        }

        [Fact]
        public void The_log_index_lists_the_service_logs_and_marks_empty_sections()
        {
            using (var scope = new WirelessScope())
            {
                scope.Write(Path.Combine("app", "Logs", "ElvaRia Home Service", "MainLog1.txt"), "x");
                string page = File.ReadAllText(new CvLogIndexGenerator().GetLogIndexFile());
                Assert.Contains(">MainLog1.txt</a></li>", page);
                Assert.Contains(">View Wireless log file folder.</a></li>", page);
                Assert.Equal(4, Regex.Matches(page, "<li>N/A</li>").Count);
                Assert.DoesNotMatch(@"\{[0-9A-Fa-f-]{36}\}", page);
            }
        }

        [Fact]
        public void Wireless_links_point_each_video_at_the_cache_server()
        {
            var table = new ElvaRiaVideo().CV_Videos;
            var row = table.NewCV_VideosRow();
            row.ID = 7;
            table.AddCV_VideosRow(row);
            using (new WirelessScope())
            using (var updater = new WirelessLinkUpdater("127.0.0.1"))
                updater.UpdateWirelessLinks(table);
            Assert.Equal("http://127.0.0.1:9053/Player.htm?7", row.HomeURL);
            Assert.Equal("<script src=\"http://127.0.0.1:9053/e.js?7\"></script>", row.HomeEmbeddedLink);
        }

        [Fact]
        public void Cleaning_deletes_the_cache_files_of_no_record_or_checksum_and_sums_them()
        {
            using (var scope = new WirelessScope())
            {
                string[] kept = { "CoverImages/CVCI_1.jpg", "Thumbnails/CVCH_abc.jpg", "Media/CV_abc.cache", "../Converted Files/abc.wmv" };
                string[] gone = { "CoverImages/CVCI_2.jpg", "Thumbnails/CVCH_old.jpg", "Media/CV_old.cache", "../Converted Files/old.wmv" };
                foreach (string name in kept.Concat(gone))
                    scope.Write("data/Cache/Home/" + name, "12345");

                List<CacheCleanResult> results;
                using (var controller = new CachedFileController())
                    results = controller.CleanUpCachedFiles(new List<string> { "1" }, new List<string> { "abc" });

                Assert.Equal(new[] { "Cover Image", "Thumbnail", "Chapter" }, results.Select(r => r.Title));
                Assert.All(results, r => Assert.Equal(5, r.TotalFileSize));
                Assert.All(kept, name => Assert.True(File.Exists(scope.Data + "Cache/Home/" + name)));
                Assert.All(gone, name => Assert.False(File.Exists(scope.Data + "Cache/Home/" + name)));
            }
        }

        [Fact]
        public void Cleaning_deletes_nothing_when_the_library_database_cannot_be_read()
        {
            using (var scope = new WirelessScope())
            {
                string cover = scope.Write("data/Cache/Home/CoverImages/CVCI_2.jpg", "x");
                using (var controller = new CachedFileController())
                    Assert.Empty(controller.CleanUpCachedFiles());
                Assert.True(File.Exists(cover));
            }
        }

        [Fact]
        public void Progress_counts_the_cached_files_and_the_missing_chapters()
        {
            using (var scope = new WirelessScope())
            {
                scope.Write("cache/CV_abc.cache", "x");
                scope.Write("files/1.wmv", "x");
                var cached = new DataTable();
                cached.Columns.Add("Checksum");
                cached.Rows.Add("abc");
                cached.Rows.Add("def");
                cached.Rows.Add(DBNull.Value);
                var chapters = new DataTable();
                chapters.Columns.Add("ID", typeof(int));
                chapters.Columns.Add("FileExtension");
                chapters.Rows.Add(1, ".wmv");
                chapters.Rows.Add(2, ".wmv");
                Assert.Equal(1, DatabaseTools.CountCachedFiles(cached, scope.Root + "cache" + Path.DirectorySeparatorChar));
                Assert.Equal(1, DatabaseTools.CountMissingChapters(chapters, scope.Root + "files" + Path.DirectorySeparatorChar));
            }
        }

        [Fact]
        public void A_home_user_is_read_with_the_decrypted_password()
        {
            using (new WirelessScope())
            using (var crypto = new CvCrypto())
            {
                WirelessScope.Set(WirelessScope.HomeKey, "HomeAccountName", "teacher");
                WirelessScope.Set(WirelessScope.HomeKey, "HomeAccountPassword", crypto.EncryptTo64BaseString("s3cret"));
                using (var user = new CvHomeUser())
                {
                    Assert.Equal("teacher", user.UserName);
                    Assert.Equal("s3cret", user.Password);
                    // Wireless needs a valid licence, which no test has.
                    Assert.Equal(CvHomeUser.AccountType.Home, user.CurrentUserType);
                }
            }
        }

        [Fact]
        public void The_old_home_manager_login_moves_to_the_home_key()
        {
            using (new WirelessScope())
            {
                WirelessScope.Set(WirelessScope.LibraryKey, "HomeManagerName", "teacher");
                WirelessScope.Set(WirelessScope.LibraryKey, "HomeManagerPassword", "pw");
                Assert.True(new HomeChecker().CheckFromRegistry());
                Assert.Equal("teacher", WirelessScope.Get(WirelessScope.HomeKey, "HomeAccountName"));
                Assert.Null(WirelessScope.Get(WirelessScope.LibraryKey, "HomeManagerName"));
            }
        }

        [Fact]
        public void The_wireless_licence_is_refused_without_a_school_or_with_a_malformed_key_which_is_deleted()
        {
            using (new WirelessScope())
            {
                Assert.False(Manager.HasValidLicence);
                WirelessScope.Set(WirelessScope.LibraryKey, "School Name", "Springfield Primary");
                WirelessScope.Set(WirelessScope.LibraryKey, "WirelessLicence", "not-a-key");
                Assert.False(Manager.HasValidLicence);
                Assert.Null(WirelessScope.Get(WirelessScope.LibraryKey, "WirelessLicence"));
            }
        }
    }
}
