/*
 * Handles one file, Target, as a path relative to both the installation folder and the backup
 * folder, for tasks built from the update feed. Backup copies the installed file to the same
 * relative path under the backup folder, Rollback copies it back with overwrite, and Execute runs
 * GetTask on the thread pool.
 */
using System.IO;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Common.Updater.Enums;

namespace ElvaRia.LocalCache.Common.Updater.Tasks.primitives
{
    public abstract class BaseUpdateTask : IUpdateTask
    {
        protected readonly uint UpdateBuildNumber;
        protected readonly string Target;
        protected readonly string InstallationFolder;
        protected readonly string BackupFolder;
        public UpdaterTaskType TaskType { get; }
        protected BaseUpdateTask(uint updateBuildNumber,string target, string installationFolder, string backupFolder, UpdaterTaskType taskType)
        {
            UpdateBuildNumber = updateBuildNumber;
            Target = target;
            InstallationFolder = installationFolder;
            BackupFolder = backupFolder;
            TaskType = taskType;
        }

        public Task Execute(CancellationToken cancellationToken)
        {
            return Task.Run(GetTask, cancellationToken);
        }

        public Task Backup()
        {
            return Task.Run(() =>
            {
                var target = Path.Combine(BackupFolder, Target);
                // An existing backup is never overwritten, so repeated Backup calls keep the first
                // copy taken.
                if (!File.Exists(target))
                {
                    var dir = Path.GetDirectoryName(target);
                    if (!Directory.Exists(dir))
                    {
                        Directory.CreateDirectory(dir);
                    }

                    // The copy does not overwrite, since the file was just found absent; if the
                    // installed file is missing, File.Copy throws FileNotFoundException.
                    File.Copy(Path.Combine(InstallationFolder, Target), target);
                }
            });
        }

        public Task Rollback()
        {
            return Task.Run(() =>
            {
                var from = Path.Combine(BackupFolder, Target);
                // With no backup there is nothing to restore, so the installed file is left as it
                // is.
                if (File.Exists(from))
                {
                    var to = Path.Combine(InstallationFolder, Target);
                    File.Copy(from, to, true);
                }
            });
        }

        private void GetTask()
        {
        }
    }
}
