using System;
using Microsoft.Win32;

namespace ElvaRia.Upload.Components.Scheduler {
    /// <summary>
    /// Keeps each application's schedule option in HKLM\SOFTWARE\ElvaRia\Scheduler\&lt;application&gt; and
    /// works out its run windows: AllTime runs always; NightlySixPMToSevenAM runs from 6pm to 7am.
    /// </summary>
    public static class SchedulerUtility {
        private const string SCHEDULER_KEY = @"SOFTWARE\ElvaRia\Scheduler";
        private const string SCHEDULE_OPTION_VALUE = "ScheduleOption";
        private const int NIGHTLY_START_HOUR = 18;
        private const int NIGHTLY_FINISH_HOUR = 7;

        /// <summary>
        /// The stored schedule of the application; AllTime when none (or an unknown one) is stored.
        /// </summary>
        public static Schedule LoadSchedule(ScheduleApplicationName applicationName) {
            ScheduleType option = ScheduleType.AllTime;
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(GetKeyPath(applicationName))) {
                object value = key?.GetValue(SCHEDULE_OPTION_VALUE);
                ScheduleType stored;
                if (value != null && Enum.TryParse(value.ToString(), out stored) && Enum.IsDefined(typeof(ScheduleType), stored)) {
                    option = stored;
                }
            }
            return InitializeSchedule(option);
        }

        /// <summary>
        /// Stores the schedule option of the application.
        /// </summary>
        public static void UpdateSchedule(ScheduleApplicationName applicationName, Schedule schedule) {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(GetKeyPath(applicationName))) {
                key.SetValue(SCHEDULE_OPTION_VALUE, schedule.ScheduleOption.ToString());
            }
        }

        /// <summary>
        /// The current run window of the option: for the nightly option the window that holds now, or
        /// the coming night's window when now is in the day.
        /// </summary>
        public static Schedule InitializeSchedule(ScheduleType scheduleOption) {
            return GetSchedule(scheduleOption, DateTime.Now);
        }

        /// <summary>
        /// The run window that follows a finished one (the same rule as InitializeSchedule, from now).
        /// </summary>
        public static Schedule GetNextSchedule(ScheduleType scheduleOption) {
            return GetSchedule(scheduleOption, DateTime.Now);
        }

        /// <summary>
        /// The run window of the option at the given time.
        /// </summary>
        public static Schedule GetSchedule(ScheduleType scheduleOption, DateTime now) {
            var schedule = new Schedule { ScheduleOption = scheduleOption };
            if (scheduleOption == ScheduleType.NightlySixPMToSevenAM) {
                DateTime night = now.Hour < NIGHTLY_FINISH_HOUR ? now.Date.AddDays(-1) : now.Date;
                schedule.StartTime = night.AddHours(NIGHTLY_START_HOUR);
                schedule.FinishTime = night.AddDays(1).AddHours(NIGHTLY_FINISH_HOUR);
            } else {
                schedule.StartTime = DateTime.MinValue;
                schedule.FinishTime = DateTime.MaxValue;
            }
            return schedule;
        }

        private static string GetKeyPath(ScheduleApplicationName applicationName) {
            return SCHEDULER_KEY + @"\" + applicationName;
        }
    }
}
