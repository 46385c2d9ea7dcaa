/*
 * Base update task tagged as UpdaterTaskType.DataUpdate, built by UpdaterTaskFactory from each
 * matching dataUpdateTask condition.
 */
using ElvaRia.LocalCache.Common.Updater.Enums;
using ElvaRia.LocalCache.Common.Updater.Tasks.primitives;

namespace ElvaRia.LocalCache.Common.Updater.Tasks
{
    public class DataUpdateTask : BaseUpdateTask
    {
        public DataUpdateTask(uint updateBuildNumber, string target, string installationFolder, string backupFolder) : base(updateBuildNumber, target, installationFolder, backupFolder, UpdaterTaskType.DataUpdate)
        {
        }
    }
}
