/*
 * Kinds of updater task, which IUpdaterTaskFactory.CreateTask takes to choose what to build.
 */
namespace ElvaRia.LocalCache.Common.Updater.Enums
{
    public enum UpdaterTaskType
    {
        GetUpdate,
        AppUpdate,
        DataUpdate,
        ConfigUpdate,
        Cleanup
    }
}
