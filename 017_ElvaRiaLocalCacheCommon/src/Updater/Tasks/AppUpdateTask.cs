/*
 * Replaces the installed application files with a downloaded update and can restore them. Backup
 * copies the files that FileHelper.GetFiles selects under the target folder by
 * UpdaterConstants.RequiredFileTypes into the backup folder, keeping their relative paths. Execute
 * deletes that same file set, then copies every file from the new updates folder into the target
 * folder, except paths that start with the excluded folder. Rollback deletes the file set again
 * and copies the whole backup back. Progress is written as UpdaterStatus values to the factory's
 * CurrentState, and Rollback can only restore what an earlier Backup copied.
 */
using System;
using System.IO;
using System.Linq;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Common.Updater.Enums;
using ElvaRia.LocalCache.Common.Updater.Exceptions;
using ElvaRia.LocalCache.Common.Utils;
using Microsoft.Extensions.Logging;

namespace ElvaRia.LocalCache.Common.Updater.Tasks
{
    public class AppUpdateTask : IUpdateTask
    {
        public UpdaterTaskType TaskType => UpdaterTaskType.AppUpdate;

        private readonly string _newUpdatesFolder;
        private readonly string _targetFolder;
        
        private readonly IUpdaterTaskFactory _updaterTaskFactory;
        /// <summary>
        /// ApplyUpdates skips any update file whose full path starts with this string; the factory
        /// passes the task parameter here.
        /// </summary>
        private readonly string _excludeFolder;
        private readonly string _backupFolder;
        
        private readonly ILogger<AppUpdateTask> _logger;
        
        public AppUpdateTask(
            IUpdaterTaskFactory updaterTaskFactory,
            string newUpdatesFolder,
            string targetFolder,
            string excludedFolder,
            string backupFolder,
            ILoggerFactory loggerFactory)
        {
            _updaterTaskFactory = updaterTaskFactory;
            _newUpdatesFolder = newUpdatesFolder;
            _targetFolder = targetFolder;
            _excludeFolder = excludedFolder;
            _backupFolder = backupFolder;
            _logger = loggerFactory.CreateLogger<AppUpdateTask>();
        }

        public Task Execute(CancellationToken cancellationToken)
        {
            // This is set before Task.Run, so the state already reads InstallationInProgress when
            // Execute returns, even if the work is still queued.
            _updaterTaskFactory.CurrentState = UpdaterStatus.InstallationInProgress;
            // The token only stops the work if it is cancelled before the work starts; once the
            // work is running, the deletes and copies run to the end or fail.
            return Task.Run(() =>
            {
                try
                {
                    _logger.LogDebug("Attempting to remove old application files at {AppInstallPath}", _targetFolder);
                    // Old files are deleted before the copy, so deleted files the update does not
                    // supply stay gone; a failure in either step sets InstallationFailed and is
                    // rethrown wrapped in UpdaterException.
                    RemoveOldInstall();
                    _logger.LogDebug("Old application files are successfully removed.");
                    ApplyUpdates();
                    _updaterTaskFactory.CurrentState = UpdaterStatus.InstallationFinished;
                }
                catch (Exception e)
                {
                    _updaterTaskFactory.CurrentState = UpdaterStatus.InstallationFailed;
                    throw new UpdaterException("Failed to install the updates.", e);
                }
            }, cancellationToken);
        }

        public Task Backup()
        {
            // Same pattern as Execute: the state is set synchronously, then becomes BackupFinished
            // or BackupFailed when the copy ends.
            _updaterTaskFactory.CurrentState = UpdaterStatus.BackupInProgress;
            return Task.Run(() =>
            {
                try
                {
                    BackupFiles();
                    _updaterTaskFactory.CurrentState = UpdaterStatus.BackupFinished;
                }
                catch (Exception e)
                {
                    _updaterTaskFactory.CurrentState = UpdaterStatus.BackupFailed;
                    throw new UpdaterException("Failed to back up application files.", e);
                }
            });
        }

        public Task Rollback()
        {
            return Task.Run(() =>
            {
                // Partial new files are cleared first so that files added by the failed update but
                // absent from the backup are removed; the backup copies then overwrite the rest,
                // and no state is reported.
                RemoveParitalNewInstall();
                RollbackFiles();
            });
        }

        #region Private Methods


        private void RemoveOldInstall()
        {
            // Only the files that FileHelper.GetFiles returns for
            // UpdaterConstants.RequiredFileTypes are deleted; anything else in the target folder
            // stays.
            foreach (var target in FileHelper.GetFiles(_targetFolder, UpdaterConstants.RequiredFileTypes, SearchOption.AllDirectories))
            {
                if (File.Exists(target))
                {
                    File.Delete(target);
                }
            }
        }

        private void ApplyUpdates()
        {
            var files = Directory.GetFiles(_newUpdatesFolder, "*", SearchOption.AllDirectories)
                .Where(f => !f.StartsWith(_excludeFolder));

            foreach (var update in files)
            {
                // Every update file is copied whatever its type, and its relative path under the
                // updates folder is reused under the target folder, which reproduces the subfolder
                // layout.
                var target = Path.Combine(_targetFolder, FileHelper.GetRelativePath(update, _newUpdatesFolder));
                
                #region Ensure parent directory exists                
                
                EnsureDirectoryCreated(target);

                #endregion
                
                // Copy update file into target location
                File.Copy(update, target, true);
                _logger.LogDebug("Copied file {UpdateFile} to {TargetFilePath}", update, target);
            }
        }

        /// <summary>
        /// Only the default true is used here; with false, every file lands directly in the backup
        /// folder, and same-named files from different subfolders overwrite one another.
        /// </summary>
        private void BackupFiles(bool keepDirectoryStructure = true)
        {
            foreach (var file in FileHelper.GetFiles(_targetFolder, UpdaterConstants.RequiredFileTypes, SearchOption.AllDirectories))
            {
                var target = Path.Combine(_backupFolder, Path.GetFileName(file));

                if (keepDirectoryStructure)
                {
                    var relativePath = FileHelper.GetRelativePath(file, _targetFolder);
                    target = Path.Combine(_backupFolder, relativePath);
                }

                #region Ensure parent directory exists                
                
                EnsureDirectoryCreated(target);

                #endregion

                // Copy update file into target location
                File.Copy(file, target, true);
            }
        }
        
        /// <summary>
        /// Creates a file's parent directory when it is missing, because File.Copy does not create
        /// directories.
        /// </summary>
        private void EnsureDirectoryCreated(string filePath)
        {
            var directory = Path.GetDirectoryName(filePath);
            if (!Directory.Exists(directory))
            {
                Directory.CreateDirectory(directory);
            }
        }

        private void RollbackFiles()
        {
            // The whole backup tree is restored, not just the required file types, and each file
            // goes back to its relative location.
            var files = Directory.GetFiles(_backupFolder, "*", SearchOption.AllDirectories);

            foreach (var from in files)
            {
                var to = Path.Combine(_targetFolder, FileHelper.GetRelativePath(from, _backupFolder));
                if (File.Exists(to))
                {
                    File.Delete(to);
                }
                EnsureDirectoryCreated(to);
                File.Copy(from, to, true);
            }
        }

        private void RemoveParitalNewInstall()
        {
            // Each delete is caught and logged on its own, so one locked file does not stop the
            // remaining deletes or the restore that follows in Rollback.
            foreach (var target in FileHelper.GetFiles(_targetFolder, UpdaterConstants.RequiredFileTypes, SearchOption.AllDirectories))
            {
                try
                {
                    if (File.Exists(target))
                    {
                        File.Delete(target);
                    }
                }
                catch (Exception e)
                {
                    _logger.LogError(
                        new EventId(LoggingEvents.FailedToDeletePhysicalFile),
                        e,
                        "Failed to remove partially installed new update at {FilePath}",
                        target);
                }
            }
        }

        #endregion
    }
}
