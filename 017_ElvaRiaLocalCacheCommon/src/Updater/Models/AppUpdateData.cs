/*
 * A version build record with an optional scheduled update time.
 */
using System;

namespace ElvaRia.LocalCache.Common.Updater.Models
{
    public class AppUpdateData : VersionBuild
    {
        public DateTime? UpdateScheduleTime { get; set; }
    }
}
