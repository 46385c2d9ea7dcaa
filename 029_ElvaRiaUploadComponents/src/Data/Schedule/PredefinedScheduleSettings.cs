/*
 * Builds the fixed schedules that each PredefinedScheduleOptions value stands for and caches them.
 * GetScheduleSetting first checks the shared dictionary without a lock. On a miss it takes the
 * lock, checks again, calls one private builder and stores the result. Each builder starts from a
 * new ScheduleSettings, which already holds one item per weekday, and overwrites the start time
 * and duration of those items in place. Later calls for the same option return the same cached
 * object. Its start times keep the date of the first call, because each builder uses
 * DateTime.Today at build time.
 */
using System;
using System.Collections.Generic;

namespace ElvaRia.Upload.Components.Data.Schedule
{
    public static class PredefinedScheduleSettings
    {
        /// <summary>
        /// Serializes building and adding entries so that each option is built and added at most
        /// once.
        /// </summary>
        private static object accessLock = new object();
        /// <summary>
        /// Cache keyed by option, filled lazily on first request; entries are never removed.
        /// </summary>
        private static Dictionary<PredefinedScheduleOptions, ScheduleSettings> predefinedSettings
            = new Dictionary<PredefinedScheduleOptions, ScheduleSettings>();

        /// <summary>
        /// Set by the static constructor, but any caller can replace it.
        /// </summary>
        public static PredefinedScheduleOptions DefaultOption
        {
            get;
            set;
        }

        static PredefinedScheduleSettings()
        {
            DefaultOption = PredefinedScheduleOptions.AfterHoursExtendedInWeekend;
        }

        /// <summary>
        /// Returns the cached instance when there is one; otherwise builds, caches and returns it.
        /// An option with no case in the switch yields null and is not cached, so each later call
        /// for it goes through the lock again.
        /// </summary>
        public static ScheduleSettings GetScheduleSetting(PredefinedScheduleOptions option)
        {
            ScheduleSettings setting = null;
            // Fast path: a hit returns without taking the lock.
            if (!predefinedSettings.ContainsKey(option))
            {
                lock (accessLock)
                {
                    // Checked again inside the lock, because another thread may have added the
                    // entry between the first check and acquiring the lock; adding twice would
                    // make Add throw.
                    if (!predefinedSettings.ContainsKey(option))
                    {
                        switch (option)
                        {
                            case PredefinedScheduleOptions.Never:
                                setting = GetNeverSetting();
                                break;
                            case PredefinedScheduleOptions.Always:
                                setting = GetAlwaysSetting();
                                break;
                            case PredefinedScheduleOptions.AfterHours:
                                setting = GetAfterHoursSetting();
                                break;
                            case PredefinedScheduleOptions.AfterHoursExtendedInWeekend:
                                setting = GetAfterHoursExtendedInWeekendSetting();
                                break;
                            case PredefinedScheduleOptions.NightTime:
                                setting = GetNightTimeSetting();
                                break;
                        }

                        // setting stays null only for an option the switch does not handle.
                        if (setting != null)
                        {
                            predefinedSettings.Add(option, setting);
                        }
                    }
                    else
                    {
                        // Another thread built this entry while this one waited for the lock.
                        setting = predefinedSettings[option];
                    }
                }
            }
            else
            {
                setting = predefinedSettings[option];
            }
            return setting;
        }

        /// <summary>
        /// Only the frequency changes; the seven day items keep their constructor defaults.
        /// </summary>
        private static ScheduleSettings GetNeverSetting()
        {
            ScheduleSettings settings = new ScheduleSettings()
            {
                Frequency = ScheduleFrequency.Never
            };

            return settings;
        }

        private static ScheduleSettings GetAlwaysSetting()
        {
            ScheduleSettings settings = new ScheduleSettings()
            {
                Frequency = ScheduleFrequency.Daily
            };

            // The dictionary values are ScheduleItem objects, so changing their fields in place is
            // allowed during enumeration; only adding or removing keys would break the loop.
            foreach (var item in settings.ScheduleItems)
            {
                ScheduleItem timeItem = item.Value;
                timeItem.StartTime = DateTime.Today;
                timeItem.Duration = 24;
            }

            return settings;
        }

        private static ScheduleSettings GetAfterHoursSetting()
        {
            ScheduleSettings settings = new ScheduleSettings()
            {
                Frequency = ScheduleFrequency.Daily
            };

            foreach (var item in settings.ScheduleItems)
            {
                ScheduleItem timeItem = item.Value;
                // 18 * 60 = 1080 minutes, which is 18:00 today. With 13 hours, each window runs to
                // 07:00 the next day.
                timeItem.StartTime = DateTime.Today.AddMinutes(18 * 60);
                timeItem.Duration = 13;
            }

            return settings;
        }

        private static ScheduleSettings GetAfterHoursExtendedInWeekendSetting()
        {
            ScheduleSettings settings = new ScheduleSettings()
            {
                Frequency = ScheduleFrequency.WeekdaysAndWeekends
            };

            foreach (var item in settings.ScheduleItems)
            {
                ScheduleItem timeItem = item.Value;
                // Sunday starts at 00:00 and lasts 24 + 7 = 31 hours, ending at 07:00 on Monday.
                // Friday runs from 18:00 for 24 - 18 = 6 hours, ending at midnight. Saturday
                // covers the whole day. The other days run from 18:00 for 13 hours.
                if (timeItem.DayOfWeek == DayOfWeek.Sunday)
                {
                    timeItem.StartTime = DateTime.Today;
                    timeItem.Duration = 24 + 7;
                } else if (timeItem.DayOfWeek == DayOfWeek.Friday)
                {
                    timeItem.StartTime = DateTime.Today.AddMinutes(18 * 60);
                    timeItem.Duration = 24 - 18;
                }
                else if (timeItem.DayOfWeek == DayOfWeek.Saturday)
                {
                    timeItem.StartTime = DateTime.Today;
                    timeItem.Duration = 24;
                }
                else
                {                    
                    timeItem.StartTime = DateTime.Today.AddMinutes(18 * 60);
                    timeItem.Duration = 13;
                }
            }

            return settings;
        }

        private static ScheduleSettings GetNightTimeSetting()
        {
            ScheduleSettings settings = new ScheduleSettings()
            {
                Frequency = ScheduleFrequency.Daily
            };

            foreach (var item in settings.ScheduleItems)
            {
                ScheduleItem timeItem = item.Value;
                timeItem.StartTime = DateTime.Today;
                // Every day runs from 00:00 for 6 hours, that is until 06:00.
                timeItem.Duration = 6;
            }

            return settings;
        }
    }
}
