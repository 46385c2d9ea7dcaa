/*
 * Base update task tagged as UpdaterTaskType.ConfigUpdate; it gets backup and rollback of its one
 * target file from BaseUpdateTask.
 */
using ElvaRia.LocalCache.Common.Updater.Enums;
using ElvaRia.LocalCache.Common.Updater.Tasks.primitives;

namespace ElvaRia.LocalCache.Common.Updater.Tasks
{
    public class ConfigUpdateTask : BaseUpdateTask
    {
        public ConfigUpdateTask(uint updateBuildNumber, string target, string installationFolder, string backupFolder) :
            base(updateBuildNumber, target, installationFolder, backupFolder, UpdaterTaskType.ConfigUpdate)
        {
        }
    }
}
