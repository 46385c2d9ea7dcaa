/*
 * Empties the temp folder through the DirectoryInfo Empty extension. Failures are logged at debug
 * level and not rethrown, and Backup and Rollback return completed tasks without doing anything.
 */
using System;
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Common.Updater.Enums;
using ElvaRia.LocalCache.Common.Updater.Extensions;
using Microsoft.Extensions.Logging;

namespace ElvaRia.LocalCache.Common.Updater.Tasks
{
    public class CleanupTask : IUpdateTask
    {
        public UpdaterTaskType TaskType { get; }

        private readonly string _tempFolder;

        private readonly ILogger<CleanupTask> _logger;

        public CleanupTask(
            string tempFolder,
            ILoggerFactory loggerFactory)
        {
            _tempFolder = tempFolder;
            _logger = loggerFactory.CreateLogger<CleanupTask>();
            TaskType = UpdaterTaskType.Cleanup;
        }

        public Task Execute(CancellationToken cancellationToken)
        {
            return Task.Run(() => { CleanupTemp(); }, cancellationToken);
        }

        /// <summary>
        /// A completed task lets callers await this the same way as tasks that do real backup work.
        /// </summary>
        public Task Backup()
        {
            return Task.CompletedTask;
        }

        public Task Rollback()
        {
            return Task.CompletedTask;
        }

        #region Private Methods

        private void CleanupTemp()
        {
            // A null, empty or whitespace path skips cleanup entirely.
            if (string.IsNullOrWhiteSpace(_tempFolder))
            {
                return;
            }
            
            // Exceptions from Empty are logged but not rethrown, so the task from Execute
            // completes successfully even when files are locked.
            try
            {
                DirectoryInfo dir = new DirectoryInfo(_tempFolder);
                dir.Empty();
            }
            catch (Exception e)
            {
                // No need to interrupt the application.
                _logger.LogDebug(e, "Failed to clean up temp folder at {TempFolder}", _tempFolder);
            }
        }

        #endregion
    }
}
