/*
 * Declares the contract for reading backup settings and the settings object it returns; its
 * schedule values and last completion time are nullable and may be unset.
 */
using System;

namespace ElvaRia.Library.Components.Host
{
    public interface IBackupManager
    {
        BackupConfiguration GetConfiguration();
    }

    public class BackupConfiguration 
    {
        public String TargetDirPath { get; set; }
        public Boolean Scheduled { get; set; }
        public ScheduleFrequency? ScheduleFrequency { get; set; }
        public DateTime? ScheduleTime { get; set; }
        public DateTime? LastCompleteTime { get; set; }
    }
}
