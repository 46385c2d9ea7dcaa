/*
 * Runs the application self-update requested by the server's "update" command. AppUpdate reads the
 * JSON payload and either calls PerformUpdate at once or schedules it through the job service for
 * the given UTC time. PerformUpdate checks disk space and whether an updater is already running,
 * runs a cleanup task, asks the server for the installed build, validates the requested build,
 * downloads the package, then reports IN_PROGRESS and starts the updater executable as a separate
 * process. Failures along the way are reported to the server as an ERROR device status, and the
 * updater's exit code is checked through a callback.
 */
using ElvaRia.LocalCache.Common.Application;
using ElvaRia.LocalCache.Common.Config.Application;
using ElvaRia.LocalCache.Common.ProcessManager;
using ElvaRia.LocalCache.Common.Updater;
using ElvaRia.LocalCache.Common.Updater.Enums;
using ElvaRia.LocalCache.Common.Updater.Models;
using TaskConfiguration = ElvaRia.LocalCache.Common.Updater.Models.TaskConfiguration;
using ElvaRia.LocalCache.Common.Utils;
using ElvaRia.LocalCache.Common.Utils.DirectoryHelper;
using ElvaRia.LocalCache.JobProcessing;
using ElvaRia.LocalCache.Sockets.Abstractions;
using ElvaRia.LocalCache.Sockets.Implementations.Commands.Primitives;
using ElvaRia.LocalCache.Sockets.Models.Enums;
using CommandRouter.Attributes;
using Microsoft.Extensions.Logging;
using Newtonsoft.Json;
using System;
using System.IO;
using System.Linq;
using System.Linq.Expressions;
using System.Threading;
using System.Threading.Tasks;

namespace ElvaRia.LocalCache.Sockets.Implementations.Commands
{
    public class AppUpdateCommand : BaseCommand
    {
        private readonly IApplicationPaths _applicationPaths;
        private readonly ILogger<AppUpdateCommand> _logger;
        private readonly IUpdaterTaskFactory _updaterTaskFactory;
        private readonly IServerMessageSender _serverMsgSender;
        private readonly IApplicationConfiguration _applicationConfiguration;
        private readonly IJobService _jobService;
        private readonly IApplicationInformation _applicationInformation;
        private readonly IProcessFactory _processFactory;

        public AppUpdateCommand(
            IApplicationPaths applicationPaths,
            ILoggerFactory loggerFactory,
            IUpdaterTaskFactory updaterTaskFactory,
            IServerMessageSender serverMsgSender,
            IApplicationConfiguration applicationConfiguration,
            IJobService jobService,
            IProcessFactory processFactory,
            IApplicationInformation applicationInformation)
        {
            _applicationPaths = applicationPaths;
            _logger = loggerFactory.CreateLogger<AppUpdateCommand>();
            _updaterTaskFactory = updaterTaskFactory;
            _serverMsgSender = serverMsgSender;
            _applicationConfiguration = applicationConfiguration;
            _jobService = jobService;
            _applicationInformation = applicationInformation;
            _processFactory = processFactory;
        }

        [Command("update")]
        public Task AppUpdate()
        {
            var data = GetData();
            if (data == null)
            {
                _logger.LogWarning("Updater is not run due to missing update data.");
                return Task.CompletedTask;
            }

            var updateData = JsonConvert.DeserializeObject<AppUpdateData>(data.ToString());
            // Deserializing the JSON text "null" gives a null updateData, which takes this branch,
            // reaches PerformUpdate and is rejected there by IsValidUpdate after the cleanup and
            // build lookup have run.
            if (updateData?.UpdateScheduleTime == null)
            {
                _logger.LogInformation("No schedule is defined. Update will be run right now.");
                return PerformUpdate(updateData);
            }

            _logger.LogInformation("Update is scheduled to be run at UTC time {ScheduleTime}", updateData.UpdateScheduleTime);
            // The call expression is handed to the job service with the schedule time and the
            // queue name "default"; the command returns without waiting for the update.
            _jobService.Schedule<AppUpdateCommand>(c => c.PerformUpdate(updateData), updateData.UpdateScheduleTime.Value, "default");

            return Task.CompletedTask;
        }

        /// <summary>
        /// Perform update
        /// </summary>
        /// 
        /// <param name="updateData">
        /// Updated version data
        /// </param>
        public async Task PerformUpdate(AppUpdateData updateData)
        {
            try
            {
                // Low disk space is reported to the server as a failure, unlike the busy check
                // below, which returns without sending any status.
                if (!IsEnoughDiskSpace())
                {
                    await FireUpdateFailureStatus();
                    return;
                }

                // Skips when the factory reports CanUpdate as false or an updater process is
                // already running; the finally block still sets CanUpdate to true on this path.
                if (!_updaterTaskFactory.CanUpdate || ProcessHelper.IsRunning("ElvaRia.LocalCache.Updater.exe"))
                {
                    _logger.LogDebug("Update cannot run because the previous update is still running.");
                    return;
                }

                // Cleanup runs before any version check, so it happens even when the update is
                // later rejected.
                await _updaterTaskFactory.CreateTask(UpdaterTaskType.Cleanup).Execute(CancellationToken.None);

                // The server is asked for the build of the installed version; its Id is compared
                // with the update's Id and is also passed to the updater.
                var appBuild = await _serverMsgSender.GetBuild(_applicationInformation.Version).ConfigureAwait(false);
                if (appBuild == null)
                {
                    _logger.LogDebug("Failed to get the build info for the current installed version {VersionLabel}", _applicationInformation.Version);
                    _logger.LogWarning("Updater is not run due to unknown version of current installation.");
                    await FireUpdateFailureStatus();
                    return;
                }

                // Example: with an installed build Id of 120, update Id 118 is a downgrade, 120 is
                // already up to date, and only 121 or higher goes on to the download.
                if (!IsValidUpdate(updateData, appBuild))
                {
                    await FireUpdateFailureStatus();
                    return;
                }

                // new Uri throws for a relative or malformed FileUrl, and the catch below turns
                // that into an ERROR status.
                var taskConfiguration = new TaskConfiguration.GetUpdateConfiguration
                {
                    Url = new Uri(updateData.FileUrl),
                    Checksum = updateData.Checksum
                };

                // Downloads the package together with its checksum; an exception here also ends in
                // the catch.
                await _updaterTaskFactory.CreateTask(UpdaterTaskType.GetUpdate, taskConfiguration).Execute(CancellationToken.None);

                // All subfolders of the new-update folder are searched; FirstOrDefault gives null
                // when no updater is found and File.Exists(null) is false, so that case takes the
                // else branch, while a missing folder makes EnumerateFiles throw into the catch.
                var processName = Directory.EnumerateFiles(_applicationPaths.NewUpdate, "ElvaRia.LocalCache.Updater.exe", SearchOption.AllDirectories).FirstOrDefault();

                if (File.Exists(processName))
                {
                    // The server must answer IN_PROGRESS with Ok before the updater is launched;
                    // otherwise the update stops here without an ERROR status.
                    // DateTimeOffset.MinValue is sent where the failure path sends a time 30 days
                    // ahead.
                    var result = await _serverMsgSender.SendDeviceUpdateStatus(DeviceUpdateStatus.IN_PROGRESS, DateTimeOffset.MinValue).ConfigureAwait(false);
                    if (result == null || result.Result != DeviceUpdateStatusResult.Ok)
                    {
                        _logger.LogError("Failed to send device update {Status} status while updating to version {@Version}.", DeviceUpdateStatus.IN_PROGRESS, updateData);
                        return;
                    }

                    // The feed file is expected beside the found updater, the target is the
                    // application base folder, and the build number is the installed build's Id
                    // rather than the update's.
                    var arguments = $"{UpdaterConstants.CmdXmlFeed}=\"{Path.Combine(Path.GetDirectoryName(processName), "AppUpdateFeed.xml")}\" " +
                                    $"{UpdaterConstants.CmdTargetPath}=\"{_applicationPaths.Base}\" " +
                                    $"{UpdaterConstants.CmdBuildNumber}={appBuild.Id} " +
                                    $"{UpdaterConstants.CmdLogPath}=\"{_applicationPaths.Logs}\" " +
                                    $"{UpdaterConstants.CmdDebugMode}={_applicationConfiguration.LogDebug}";
                    var processConfig = new ProcessConfig
                    {
                        Arguments = arguments,
                        ProcessName = processName
                    };

                    // NotifyUpdateStatus is the exit callback, so a negative exit code from the
                    // updater is reported as a failure.
                    var process = _processFactory.CreateProcess(processConfig, NotifyUpdateStatus);
                    process.Run();

                    _logger.LogInformation("Updater is triggered at {ProcessName} with extra arguments: {Arguments}", processName, arguments);
                }
                else
                {
                    _logger.LogError("Updater does not exist in current working folder. Full Path: {ProcessName}", processName);
                }
            }
            catch (Exception e)
            {
                // Any exception in the steps above, from the cleanup to launching the process, is
                // logged and reported to the server as an update error.
                _logger.LogError(e, "Failed to execute auto updater.");
                await FireUpdateFailureStatus();
            }
            finally
            {
                // Runs on every exit path, including the early returns and the case where an
                // updater is already running.
                _updaterTaskFactory.CanUpdate = true;
            }
        }

        /// <summary>
        /// Rejects a null update, a blank FileUrl or Checksum, an Id left at its default value, a
        /// lower build Id (a downgrade) and the same build Id; only a higher Id returns true.
        /// </summary>
        private bool IsValidUpdate(AppUpdateData updateData, VersionBuild currentInstalledBuild)
        {
            if (updateData == null || string.IsNullOrWhiteSpace(updateData.FileUrl) || string.IsNullOrWhiteSpace(updateData.Checksum) || updateData.Id == default)
            {
                _logger.LogWarning("Updater is not run due to missing update url, checksum or build number.");
                return false;
            }

            if (updateData.Id < currentInstalledBuild.Id)
            {
                _logger.LogWarning("It is not allowed to downgrade application to version {VersionLabel}", updateData.Version);
                return false;
            }

            if (updateData.Id == currentInstalledBuild.Id)
            {
                _logger.LogInformation("The installed application ({VersionLabel}) is up-to-date. No update is needed.", currentInstalledBuild.Version);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Both the temp drive and the application drive must have at least
        /// MinimumFreeSpaceForUpdate free; a network drive skips its check and counts as enough
        /// space.
        /// </summary>
        private bool IsEnoughDiskSpace()
        {
            var userDrive = DirectoryHelper.GetDrive(new DirectoryInfo(_applicationPaths.Temp));
            if (!userDrive.IsNetworkDrive && userDrive.TotalFreeSpace < UpdaterConstants.MinimumFreeSpaceForUpdate)
            {
                _logger.LogDebug("Update cannot run because the available free space of user temp drive {@TempDrive} is below {@FreeSpace}", userDrive, UpdaterConstants.MinimumFreeSpaceForUpdate.BytesToHuman());
                return false;
            }

            var appDrive = DirectoryHelper.GetDrive(new DirectoryInfo(_applicationPaths.Base));
            if (!appDrive.IsNetworkDrive && appDrive.TotalFreeSpace < UpdaterConstants.MinimumFreeSpaceForUpdate)
            {
                _logger.LogDebug("Update cannot run because the available free space of application drive {@AppDrive} is below {@FreeSpace}", appDrive, UpdaterConstants.MinimumFreeSpaceForUpdate.BytesToHuman());
                return false;
            }

            return true;
        }

        /// <summary>
        /// Any non-negative exit code counts as success; a negative one sends the ERROR status and
        /// blocks on it with GetResult, because this callback is synchronous.
        /// </summary>
        private void NotifyUpdateStatus(int exitCode)
        {
            _logger.LogInformation("Auto updater exit code {ExitCode}", exitCode);
            if (exitCode >= 0)
            {
                return;
            }

            FireUpdateFailureStatus().GetAwaiter().GetResult();
        }

        /// <summary>
        /// Sends ERROR with a time 30 days from now; a null or non-Ok reply is only logged, never
        /// thrown.
        /// </summary>
        private async Task FireUpdateFailureStatus()
        {
            var result = await _serverMsgSender.SendDeviceUpdateStatus(DeviceUpdateStatus.ERROR, DateTimeOffset.UtcNow + TimeSpan.FromDays(30));
            if (result == null || result.Result != DeviceUpdateStatusResult.Ok)
            {
                _logger.LogError("Failed to send device update {Status} status.", DeviceUpdateStatus.ERROR);
            }
        }
    }
}
