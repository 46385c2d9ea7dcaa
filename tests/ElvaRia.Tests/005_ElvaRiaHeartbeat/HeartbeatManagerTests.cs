using System;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Reflection;
using System.Threading;
using ElvaRia.Heartbeat;
using ElvaRia.Tests.LibraryApiClient;
using ElvaRia.Upload.Components.Data.Schedule;
using Microsoft.Win32;
using Xunit;

namespace ElvaRia.Tests.Heartbeat
{
    /// <summary>
    /// HeartbeatManager started as its library-server host would start it, against the online stand-in.
    /// The schedule file is named in HKLM SOFTWARE\ElvaRia\ElvaRia Home (HomeConfigFile, put back
    /// afterwards). No SyncData is given: it reads the last sync next to the entry program, which the
    /// test host does not have.
    /// </summary>
    [Collection(OnlineCollection.Name)]
    public class HeartbeatManagerTests : IDisposable
    {
        private const string HomeKey = @"SOFTWARE\ElvaRia\ElvaRia Home";
        private readonly string dir = Path.Combine(Path.GetTempPath(), "t005_" + Guid.NewGuid().ToString("N")) + Path.DirectorySeparatorChar;
        private readonly object savedConfigFile;

        public HeartbeatManagerTests()
        {
            Directory.CreateDirectory(dir);
            using (var key = Registry.LocalMachine.CreateSubKey(HomeKey))
            {
                savedConfigFile = key.GetValue("HomeConfigFile");
                key.SetValue("HomeConfigFile", dir + "schedule.xml");
            }
        }

        public void Dispose()
        {
            using (var key = Registry.LocalMachine.CreateSubKey(HomeKey))
            {
                if (savedConfigFile == null) key.DeleteValue("HomeConfigFile", false); else key.SetValue("HomeConfigFile", savedConfigFile);
            }
            try { Directory.Delete(dir, true); } catch (IOException) { }
        }

        private static void WaitFor(Func<bool> condition)
        {
            for (var i = 0; i < 100 && !condition(); i++)
                Thread.Sleep(100);
        }

        private void Schedule(PredefinedScheduleOptions option)
        {
            using (var manager = new ScheduleManager())
                manager.SetScheduleSettings(PredefinedScheduleSettings.GetScheduleSetting(option), dir + "schedule.xml");
        }

        private static DateTime? NextSync()
        {
            var args = new object[] { new ScheduleManager(), null, null, null };
            typeof(HeartbeatManager).GetMethod("GetLastAndNextSyncDateTimeUTC", BindingFlags.NonPublic | BindingFlags.Static).Invoke(null, args);
            ((ScheduleManager)args[0]).Dispose();
            return (DateTime?)args[3];
        }

        [Fact]
        public void Start_sends_a_heartbeat_and_the_diagnostics_at_once()
        {
            var online = Online.Start();
            Schedule(PredefinedScheduleOptions.Always);

            using (var manager = new HeartbeatManager(HeartbeatManager.CreateBasicServices(null), 42, "9.1", dir, new ScheduleManager(), null, "10.0.0.5", null))
            {
                manager.Start();
                WaitFor(() => online.Data.Heartbeats.Count > 0 && online.Data.Diagnostics.Count > 0);
            }

            Assert.Equal(42, (int)online.Data.Heartbeats.Single()["CrmId"]);
            var d = online.Data.Diagnostics.Single();
            Assert.Equal("9.1", (string)d["CurrentVersion"]);
            Assert.Equal("10.0.0.5", (string)d["ServerIP"]);
            // Whole MB of the data path's drive.
            Assert.Equal((ulong)new DriveInfo(Path.GetPathRoot(dir)).TotalSize / (1024 * 1024), (ulong)d["DataPathTotalSpaceMB"]);
            Assert.Equal(Newtonsoft.Json.Linq.JTokenType.Null, d["LastSyncDate"].Type);
            Assert.InRange(((DateTime)d["NextSyncDate"]).ToUniversalTime(), DateTime.UtcNow.AddMinutes(-1), DateTime.UtcNow); // continuous: now
            // No library to count: the counts go as null.
            Assert.Equal(Newtonsoft.Json.Linq.JTokenType.Null, d["TotalFiles"].Type);
        }

        [Fact]
        public void Without_a_client_the_timers_send_nothing_and_a_restart_replaces_them()
        {
            var online = Online.Start();
            using (var manager = new HeartbeatManager(new ServiceContainer(), 42, "9.1", dir, new ScheduleManager(), null, "10.0.0.5", null))
            {
                manager.Start();
                var first = (Timer)typeof(HeartbeatManager).GetField("_timerHeartbeat", BindingFlags.NonPublic | BindingFlags.Instance).GetValue(manager);
                manager.Start();
                Assert.Throws<ObjectDisposedException>(() => first.Change(0, 0));
                Thread.Sleep(500);
            }
            Assert.Empty(online.Requests);
        }

        [Fact]
        public void Schedules_are_matched_to_their_predefined_option()
        {
            foreach (var option in new[] { PredefinedScheduleOptions.Never, PredefinedScheduleOptions.Always, PredefinedScheduleOptions.AfterHours,
                PredefinedScheduleOptions.NightTime, PredefinedScheduleOptions.AfterHoursExtendedInWeekend })
                Assert.Equal(option, HeartbeatManager.SearchSimilarScheduleOption(PredefinedScheduleSettings.GetScheduleSetting(option)));

            var custom = new ScheduleSettings { Frequency = ScheduleFrequency.Daily };
            custom.ScheduleItems[DayOfWeek.Monday].Duration = 12;
            Assert.Equal(PredefinedScheduleOptions.Customized, HeartbeatManager.SearchSimilarScheduleOption(custom));
        }

        [Fact]
        public void Next_sync_follows_the_schedule_option()
        {
            // Continuous: now, in UTC like the other options.
            Schedule(PredefinedScheduleOptions.Always);
            DateTime always = NextSync().Value;
            Assert.Equal(DateTimeKind.Utc, always.Kind);
            Assert.InRange(always, DateTime.UtcNow.AddMinutes(-1), DateTime.UtcNow);

            Schedule(PredefinedScheduleOptions.AfterHours);
            DateTime now = DateTime.Now;
            // Before 18:00 today at 18:00, later tomorrow at 18:00.
            Assert.Equal(now.Date.AddHours(now.Hour >= 18 ? 42 : 18).ToUniversalTime(), NextSync());

            // Weekend schedule: now on Saturday and Sunday, else as on weeknights.
            Schedule(PredefinedScheduleOptions.AfterHoursExtendedInWeekend);
            DateTime weekend = NextSync().Value;
            now = DateTime.Now;
            if (now.DayOfWeek == DayOfWeek.Saturday || now.DayOfWeek == DayOfWeek.Sunday)
                Assert.InRange(weekend, DateTime.UtcNow.AddMinutes(-1), DateTime.UtcNow);
            else
                Assert.Equal(now.Date.AddHours(now.Hour >= 18 ? 42 : 18).ToUniversalTime(), weekend);

            Schedule(PredefinedScheduleOptions.NightTime);
            Assert.Equal(DateTime.Today.AddDays(1).ToUniversalTime(), NextSync());

            Schedule(PredefinedScheduleOptions.Never);
            Assert.Null(NextSync());

            using (var manager = new ScheduleManager())
            {
                var custom = new ScheduleSettings { Frequency = ScheduleFrequency.Daily };
                custom.ScheduleItems[DayOfWeek.Monday].Duration = 12;
                manager.SetScheduleSettings(custom, dir + "schedule.xml");
            }
            Assert.Null(NextSync());
        }
    }
}
