/*
 * Updater status values for the preparation, backup, data backup, data update and installation
 * stages, each with in-progress, failed and finished states, plus service start, stop and error.
 * None comes first, so it is the default value 0.
 */
namespace ElvaRia.LocalCache.Common.Updater.Enums
{
    public enum UpdaterStatus
    {
        None,
        Preparing,
        PreparationFailed,
        Prepared,
        BackupInProgress,
        BackupFailed,
        BackupFinished,
        DataBackupInProgress,
        DataBackupFailed,
        DataBackupFinished,
        DataUpdateInProgress,
        DataUpdateFailed,
        DataUpdateFinished,
        InstallationInProgress,
        InstallationFailed,
        InstallationFinished,
        ServiceStopped,
        ServiceStarted,
        ServiceOperationError
    }
}
