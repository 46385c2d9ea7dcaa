using System;
using System.IO;
using System.Windows.Forms;
using ElvaRia.Upload.Components.Data.Schedule;
using Xunit;
using Manager = ElvaRia.Cache.Manager.CacheManager;
using static ElvaRia.Tests.CacheManager.FormDriver;

namespace ElvaRia.Tests.CacheManager
{
    /// <summary>
    /// The Wireless manager's form (under Xvfb) on a temp library server. Jet is not implemented on Mono, so its
    /// database counts and the link rewrite stop there with the code's own handling.
    /// </summary>
    [Collection("ElvaRiaLibraryRegistry")]
    public class CacheManagerTests
    {
        private static Manager Open()
        {
            var form = new Manager();
            form.Show();
            PumpUntil(() => form.IsDisposed || Member<object>(form, "m_scsInitialSettings") != null);
            return form;
        }

        [Fact]
        public void Start_shows_the_service_version_and_fills_an_empty_address()
        {
            using (var scope = new WirelessScope())
            using (var boxes = new MessageBoxAnswerer())
            {
                WirelessScope.Set(WirelessScope.HomeKey, "ScheduledTaskOption", "RunAllTheTime");
                using (var form = Open())
                {
                    Assert.Equal("v 1.1.1.0", Member<Label>(form, "lblHomeServiceVersion").Text);
                    Assert.True(File.Exists(scope.App + "Logs" + Path.DirectorySeparatorChar + "ElvaRiaHomeGeneralLog.txt"));
                    object control = Member<object>(form, "m_sccScheduleControl");
                    Assert.NotEqual("", Member<TextBox>(control, "m_txtServerAddress").Text);
                    // Mono's ServiceController cannot read the service state: checkService logs that and asks nothing.
                    Assert.Equal(0, Member<ComboBox>(control, "m_cbxScheduleOptions").SelectedIndex);
                    Assert.Empty(boxes.Texts);
                }
            }
        }

        [Fact]
        public void An_older_service_closes_the_manager()
        {
            using (var scope = new WirelessScope())
            using (var boxes = new MessageBoxAnswerer())
            {
                File.Copy(typeof(Manager).Assembly.Location, scope.App + "ElvaRiaOnlineUploadService.exe", true);
                var form = Open();
                Assert.True(PumpUntil(() => form.IsDisposed));
                Assert.StartsWith("ElvaRia Wireless requires a ElvaRia Online Upload Service version", Assert.Single(boxes.Texts));
            }
        }

        [Fact]
        public void Apply_saves_the_schedule_for_the_service_and_starts_or_stops_it()
        {
            using (var scope = new WirelessScope())
            using (var boxes = new MessageBoxAnswerer())
            using (var form = Open())
            {
                ServiceControl.ServiceController.Install(WirelessScope.Service);
                object control = Member<object>(form, "m_sccScheduleControl");
                Member<TextBox>(control, "m_txtServerAddress").Text = "127.0.0.1";
                Member<ComboBox>(control, "m_cbxScheduleOptions").SelectedIndex = 2;
                Call(form, "btnApply_Click", form, EventArgs.Empty);

                Assert.Equal("127.0.0.1", WirelessScope.Get(WirelessScope.HomeKey, "CacheServerAddress"));
                Assert.Equal("Weekdays_6pmTo7am_AllWeekend", WirelessScope.Get(WirelessScope.HomeKey, "ScheduledTaskOption"));
                Assert.Equal(scope.App + "ElvaRiaHomeSyncConfig.xml", WirelessScope.Get(WirelessScope.HomeKey, "HomeConfigFile"));
                // 029's reader (used by the service) reads the ConfigSet file: evenings on weekdays, all weekend.
                var schedule = new ScheduleManager().GetScheduleSettings(scope.App + "ElvaRiaHomeSyncConfig.xml");
                Assert.Equal(18, schedule.ScheduleItems[DayOfWeek.Monday].StartTime.Hour);
                Assert.Equal(13, schedule.ScheduleItems[DayOfWeek.Monday].Duration);
                Assert.Equal(6, schedule.ScheduleItems[DayOfWeek.Friday].Duration);
                Assert.Equal(31, schedule.ScheduleItems[DayOfWeek.Sunday].Duration);
                Assert.Equal(System.ServiceProcess.ServiceControllerStatus.Running, new ServiceControl.ServiceController(WirelessScope.Service).Status);

                Member<ComboBox>(control, "m_cbxScheduleOptions").SelectedIndex = 3;
                Call(form, "btnApply_Click", form, EventArgs.Empty);
                Assert.Equal(System.ServiceProcess.ServiceControllerStatus.Stopped, new ServiceControl.ServiceController(WirelessScope.Service).Status);
                Assert.Equal(0, WirelessScope.Get(WirelessScope.HomeKey, "LocalCacheEnabled"));
                Assert.Empty(boxes.Texts);
            }
        }

        [Fact]
        public void Apply_says_so_when_the_service_cannot_be_started()
        {
            using (var scope = new WirelessScope())
            using (var boxes = new MessageBoxAnswerer())
            using (var form = Open())
            {
                Member<ComboBox>(Member<object>(form, "m_sccScheduleControl"), "m_cbxScheduleOptions").SelectedIndex = 0;
                Call(form, "btnApply_Click", form, EventArgs.Empty);
                PumpUntil(() => boxes.Texts.Count > 0);
                Assert.StartsWith("The cache service could not be started.", Assert.Single(boxes.Texts));
                Assert.Equal("RunAllTheTime", WirelessScope.Get(WirelessScope.HomeKey, "ScheduledTaskOption"));
            }
        }

        [Fact]
        public void Closing_with_unsaved_changes_asks_and_a_no_keeps_the_stored_schedule()
        {
            using (var scope = new WirelessScope())
            using (var boxes = new MessageBoxAnswerer { Answer = DialogResult.No })
            {
                var form = Open();
                Call(form, "btnApply_Click", form, EventArgs.Empty);
                Member<ComboBox>(Member<object>(form, "m_sccScheduleControl"), "m_cbxScheduleOptions").SelectedIndex = 1;
                form.Close();
                Assert.True(PumpUntil(() => form.IsDisposed));
                Assert.Equal("Would you like to save your current settings before closing?", Assert.Single(boxes.Texts));
                Assert.Equal("NeverRun", WirelessScope.Get(WirelessScope.HomeKey, "ScheduledTaskOption"));
            }
        }
    }
}
