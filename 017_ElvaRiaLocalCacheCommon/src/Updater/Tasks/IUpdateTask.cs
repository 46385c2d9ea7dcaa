/*
 * Contract for one update step: its task type, a cancellable Execute, and Backup and Rollback, all
 * of them asynchronous except the type.
 */
using ElvaRia.LocalCache.Common.Updater.Enums;
using System.Threading;
using System.Threading.Tasks;

namespace ElvaRia.LocalCache.Common.Updater.Tasks
{
    public interface IUpdateTask
    {
        UpdaterTaskType TaskType { get; }

        Task Execute(CancellationToken cancellationToken);
        Task Backup();
        Task Rollback();
    }
}
