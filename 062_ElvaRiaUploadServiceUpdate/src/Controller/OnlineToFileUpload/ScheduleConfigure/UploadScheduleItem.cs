/*
 * One day's upload window: day of week, start time and duration, defaulting to today at midnight
 * with a duration of 24.0.
 */
using System;

namespace ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload.ScheduleConfigure
{
    class UploadScheduleItem
    {
        public DayOfWeek DayOfWeek { get; set; }
        public DateTime StartTime { get; set; }
        public double Duration { get; set; }

        public UploadScheduleItem()
        {
            StartTime = DateTime.Today;
            Duration = 24.0;
        }
    }
}
