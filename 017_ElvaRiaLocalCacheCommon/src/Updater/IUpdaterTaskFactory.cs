/*
 * Contract for creating update tasks, either one at a time by UpdaterTaskType or as a list read
 * from an XML feed for a build number. It also holds the current UpdaterStatus and a flag saying
 * whether updating is allowed.
 */
using ElvaRia.LocalCache.Common.Updater.Enums;
using ElvaRia.LocalCache.Common.Updater.Tasks;
using System.Collections.Generic;

namespace ElvaRia.LocalCache.Common.Updater
{
    public interface IUpdaterTaskFactory
    {
        UpdaterStatus CurrentState { get; set; }
        bool CanUpdate { get; set; }

        /// <summary>
        /// The parameter defaults to null, so callers may omit it.
        /// </summary>
        IUpdateTask CreateTask(UpdaterTaskType type, object parameter = null);
        List<IUpdateTask> LoadTasksFromXmlFeed(string xmlFile, uint buildNumber);
    }
}
