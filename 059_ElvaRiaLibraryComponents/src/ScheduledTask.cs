using System;

namespace ElvaRia.Library.Components
{
    /// <summary>
    /// All time values are DateTime ticks of 100 ns: a Period of 600,000,000 is one minute, and new
    /// DateTime(CreationTime) recovers the moment.
    /// </summary>
    public class ScheduledTask
    {
        /// <summary>
        /// Get or set the schedule Id
        /// </summary>
        public Guid ScheduleId { get; set; }

        /// <summary>
        /// Get or set the creation time.
        /// Numbers of ticks that represent the date and time of this instance.
        /// </summary>
        public long CreationTime { get; set; }

        /// <summary>
        /// Get or set the expected time when the first time action will be run.
        /// Numbers of ticks that represent the date and time of this instance.
        /// </summary>
        public long DueTime { get; set; }

        /// <summary>
        /// Get or set the schedule interval.
        /// Numbers of ticks that represent the date and time of this instance.
        /// </summary>
        public long Period { get; set; }

        /// <summary>
        /// Gets or set the start time of last time when action was running.
        /// Numbers of ticks that represent the date and time of this instance.
        /// </summary>
        public long LastRunStartTime { get; set; }

        /// <summary>
        /// Gets or set the stop time of last time when action was running.
        /// Numbers of ticks that represent the date and time of this instance.
        /// </summary>
        public long LastRunStopTime { get; set; }

        /// <summary>
        /// Gets or set the last run error.
        /// </summary>
        public string LastRunError { get; set; }

        /// <summary>
        /// Gets or set the total run count
        /// </summary>
        public long TotalRunCount { get; set; }

    }
}
