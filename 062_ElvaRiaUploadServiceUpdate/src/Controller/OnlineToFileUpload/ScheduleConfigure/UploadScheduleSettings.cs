/*
 * Upload schedule that UploadScheduleWriter saves: frequency, modified date and per-day items. The
 * constructor defaults to Never, today, and one default UploadScheduleItem for each of the seven
 * days, so every day has an entry until ScheduleItems is replaced.
 */
using System;
using System.Collections.Generic;

namespace ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload.ScheduleConfigure
{
    class UploadScheduleSettings
    {
        public UploadScheduleFrequency Frequency { get; set; }
        public DateTime DateModified { get; set; }
        public Dictionary<DayOfWeek, UploadScheduleItem> ScheduleItems { get; set; }

        public UploadScheduleSettings()
        {
            Frequency = UploadScheduleFrequency.Never;
            DateModified = DateTime.Today;
            
            ScheduleItems = new Dictionary<DayOfWeek, UploadScheduleItem>();
            foreach (DayOfWeek v in Enum.GetValues(typeof(DayOfWeek)))
            {
                ScheduleItems.Add(v, new UploadScheduleItem() { DayOfWeek = v });
            }
        }
    }
}
