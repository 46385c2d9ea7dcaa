/*
 * Holds one schedule: a frequency, a modification date and one ScheduleItem per weekday keyed by
 * DayOfWeek. A new instance starts as Never, dated today, with seven items. Each item starts at
 * today's midnight and lasts 24. Builders and the XML loader overwrite these defaults.
 */
using System;
using System.Collections.Generic;

namespace ElvaRia.Upload.Components.Data.Schedule
{
    public class ScheduleSettings
    {
        public ScheduleFrequency Frequency
        {
            get;
            set;
        }

        public DateTime DateModified
        {
            get;
            set;
        }

        public Dictionary<DayOfWeek, ScheduleItem> ScheduleItems
        {
            get;
            set;
        }

        public ScheduleSettings()
        {
            this.Frequency = ScheduleFrequency.Never;
            this.DateModified = DateTime.Today;
            this.ScheduleItems = new Dictionary<DayOfWeek, ScheduleItem>();
            // Enum.GetValues returns the seven days from Sunday to Saturday, so every key is
            // present from construction on.
            foreach (DayOfWeek dow in Enum.GetValues(typeof(DayOfWeek)))
            {
                this.ScheduleItems.Add(dow, new ScheduleItem()
                {
                    DayOfWeek = dow
                });
            }
        }

    }

    public class ScheduleItem
    {
        public DayOfWeek DayOfWeek
        {
            get;
            set;
        }

        public DateTime StartTime
        {
            get;
            set;
        }

        public double Duration
        {
            get;
            set;
        }

        public ScheduleItem()
        {
            // The date part is today's, but only the time of day is saved to XML.
            this.StartTime = DateTime.Today;
            this.Duration = 24;
        }
    }
}
