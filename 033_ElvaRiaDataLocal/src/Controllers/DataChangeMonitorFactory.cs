/*
 * Creates the two kinds of IDataChangeMonitor from plain arguments, so callers only deal with the
 * interface. Each monitor receives the parent service provider through its constructor, and its
 * path, interval and options through property setters.
 */
using System;
using ElvaRia.Data.Local.Controllers.DataChangeMonitor;

namespace ElvaRia.Data.Local.Controllers
{
    public static class DataChangeMonitorFactory
    {
        public static IDataChangeMonitor CreateFileChangeMonitor(IServiceProvider parentProvider, string filePath, int checkIntervalMillisecond, bool enableLightWeightAnalysis)
        {
            return new FileChangeMonitor(parentProvider) { CheckIntervalMillisecond = checkIntervalMillisecond, TargetFilePath = filePath, EnableLightWeightAnalysis = enableLightWeightAnalysis };
        }

        public static IDataChangeMonitor CreateSyncLibraryDataChangeMonitor(IServiceProvider parentProvider, string databaseFilePath, int checkIntervalMillisecond)
        {
            // The interval argument goes into DatabaseCheckInterval here, not into
            // CheckIntervalMillisecond.
            return new LibrarySyncRecordChangeMonitor(parentProvider) { DatabaseCheckInterval = checkIntervalMillisecond, DatabaseFilePath = databaseFilePath };
        }
    }
}
