/*
 * Holds one measured interval as optional start and end times, both unset at creation.
 */
using System;

namespace ElvaRia.Upload.Accelerate.Wpf.Models
{
    internal class TimeSpanInfo
    {
        public TimeSpanInfo()
        {
        }

        public DateTime? StartTime { get; set; }

        public DateTime? EndTime { get; set; }
    }
}
