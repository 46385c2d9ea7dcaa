/*
 * Holds one schedule entry made of a day of the week, a start time and a duration; a new item
 * starts at midnight today with Duration 24.0, and DayOfWeek is left at Sunday, the enum's zero
 * value.
 */
using System;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Service.Update.Controller.OnlineToFileUpload.ScheduleConfigure
{
    class HomeScheduleItem
    {
        #region Public Member Properties

        public DayOfWeek DayOfWeek { get; set; }

        public DateTime StartTime { get; set; }

        public double Duration { get; set; }

        #endregion

        #region Construction
        public HomeScheduleItem()
        {
            this.StartTime = DateTime.Today;
            this.Duration = 24.0;
        }

        #endregion
    }
}
