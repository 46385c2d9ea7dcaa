using System;

namespace ElvaRia.Upload.Components.Scheduler {
    /// <summary>
    /// One run window of a schedule: work may run from StartTime to FinishTime (always, for AllTime).
    /// </summary>
    public class Schedule {
        public ScheduleType ScheduleOption { get; set; }

        public DateTime StartTime { get; set; }

        public DateTime FinishTime { get; set; }
    }
}
