using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using System.ServiceProcess;
using System.Threading;
using ElvaRia.LocalCache.Common;
using ElvaRia.LocalCache.Common.Updater;
using ElvaRia.LocalCache.Common.Updater.Enums;
using ElvaRia.LocalCache.Common.Updater.Extensions;
using ElvaRia.LocalCache.Common.Updater.Tasks;
using Microsoft.Extensions.Logging;
using ExitCode = ElvaRia.LocalCache.Common.Updater.UpdaterConstants.ExitCode;

namespace ElvaRia.LocalCache.Updater
{
    /// <summary>
    /// ElvaRia.LocalCache.Updater.exe -xml="feed" -target="install folder" -build=N [-log="folder"] [-debug=True]
    /// (as 021's AppUpdateCommand starts it). It runs from the Updater folder of the extracted
    /// update: the new application files are that folder's parent (the new update folder), and
    /// Backup and Temp are the new update folder's siblings. Stops the service, backs up, runs the
    /// feed's data/config tasks and the application update, rolls back on failure, cleans up and
    /// starts the service again with the result; the exit code tells the outcome.
    /// </summary>
    public static class Program
    {
        public static int Main(string[] args)
        {
            if (!TryParse(args, out var options))
            {
                Console.Error.WriteLine("Usage: ElvaRia.LocalCache.Updater.exe -xml=<feed> -target=<folder> -build=<number> [-log=<folder>] [-debug=<bool>]");
                return ExitCode.UnrecognizedCommandArguments;
            }

            var updaterFolder = AppDomain.CurrentDomain.BaseDirectory.TrimEnd(Path.DirectorySeparatorChar);
            var logFolder = options.TryGetValue(UpdaterConstants.CmdLogPath, out var log) ? log : updaterFolder;
            var debug = options.TryGetValue(UpdaterConstants.CmdDebugMode, out var debugText) && bool.TryParse(debugText, out var d) && d;
            using (var loggerFactory = new LoggerFactory())
            {
                loggerFactory.AddProvider(new FileLoggerProvider(Path.Combine(logFolder, "updater.log"), debug ? LogLevel.Debug : LogLevel.Information));
                var logger = loggerFactory.CreateLogger(typeof(Program).FullName);
                try
                {
                    var paths = new UpdaterPaths(options[UpdaterConstants.CmdTargetPath], Path.GetDirectoryName(updaterFolder), logFolder);
                    var exitCode = Run(options[UpdaterConstants.CmdXmlFeed], uint.Parse(options[UpdaterConstants.CmdBuildNumber]), updaterFolder, paths, loggerFactory, logger);
                    logger.LogInformation("Updater finished with exit code {ExitCode}", exitCode);
                    return exitCode;
                }
                catch (Exception e)
                {
                    logger.LogError(e, "Updater failed");
                    return ExitCode.ExceptionThrown;
                }
            }
        }

        public static int Run(string xmlFeed, uint buildNumber, string updaterFolder, UpdaterPaths paths, ILoggerFactory loggerFactory, ILogger logger)
        {
            var factory = new UpdaterTaskFactory(paths, loggerFactory);
            List<IUpdateTask> feedTasks;
            IUpdateTask appTask;
            try
            {
                factory.CurrentState = UpdaterStatus.Preparing;
                feedTasks = factory.LoadTasksFromXmlFeed(xmlFeed, buildNumber);
                appTask = factory.CreateTask(UpdaterTaskType.AppUpdate, updaterFolder);
                Directory.CreateDirectory(paths.Backup);
                new DirectoryInfo(paths.Backup).Empty();
                factory.CurrentState = UpdaterStatus.Prepared;
            }
            catch (Exception e)
            {
                factory.CurrentState = UpdaterStatus.PreparationFailed;
                logger.LogError(e, "Update preparation failed");
                return ExitCode.UpdatePreparationFailed;
            }

            var serviceResult = StopService(logger);
            if (serviceResult != ExitCode.NoError)
                return serviceResult;

            var exitCode = Update(feedTasks, appTask, logger);
            factory.CreateTask(UpdaterTaskType.Cleanup).Execute(CancellationToken.None).Wait();
            var startResult = StartService(exitCode == ExitCode.NoError, logger);
            return exitCode != ExitCode.NoError ? exitCode : startResult;
        }

        private static int Update(List<IUpdateTask> feedTasks, IUpdateTask appTask, ILogger logger)
        {
            try
            {
                appTask.Backup().Wait();
                foreach (var task in feedTasks)
                    task.Backup().Wait();
            }
            catch (Exception e)
            {
                logger.LogError(e, "Backup failed");
                return ExitCode.AppBackupFailed;
            }

            var failure = ExitCode.DataUpdateFailed;
            try
            {
                foreach (var task in feedTasks)
                    task.Execute(CancellationToken.None).Wait();
                failure = ExitCode.AppUpdateFailed;
                appTask.Execute(CancellationToken.None).Wait();
                return ExitCode.NoError;
            }
            catch (Exception e)
            {
                logger.LogError(e, "Update failed, rolling back");
                appTask.Rollback().Wait();
                foreach (var task in feedTasks)
                    task.Rollback().Wait();
                return failure;
            }
        }

        /// <summary>
        /// The Windows service is stopped around the update; there is none to stop elsewhere.
        /// </summary>
        private static int StopService(ILogger logger)
        {
            if (Environment.OSVersion.Platform != PlatformID.Win32NT)
                return ExitCode.NoError;
            if (!ServiceController.GetServices().Any(s => s.ServiceName == Constants.LocalCacheServiceName))
            {
                logger.LogError("Service {Service} not found", Constants.LocalCacheServiceName);
                return ExitCode.ServiceNotFound;
            }
            try
            {
                using (var service = new ServiceController(Constants.LocalCacheServiceName))
                {
                    if (service.Status != ServiceControllerStatus.Stopped)
                    {
                        service.Stop();
                        service.WaitForStatus(ServiceControllerStatus.Stopped, TimeSpan.FromMinutes(2));
                    }
                }
                return ExitCode.NoError;
            }
            catch (Exception e)
            {
                logger.LogError(e, "Failed to stop service {Service}", Constants.LocalCacheServiceName);
                return ExitCode.ServiceOperationFailed;
            }
        }

        /// <summary>
        /// The service is told the outcome as "updater-result=complete" or "updater-result=error".
        /// </summary>
        private static int StartService(bool succeeded, ILogger logger)
        {
            if (Environment.OSVersion.Platform != PlatformID.Win32NT)
                return ExitCode.NoError;
            try
            {
                using (var service = new ServiceController(Constants.LocalCacheServiceName))
                {
                    var result = succeeded ? UpdaterConstants.UpdateResult.Succeed : UpdaterConstants.UpdateResult.Failed;
                    service.Start(new[] { UpdaterConstants.CmdUpdateResult + "=" + result });
                    service.WaitForStatus(ServiceControllerStatus.Running, TimeSpan.FromMinutes(2));
                }
                return ExitCode.NoError;
            }
            catch (Exception e)
            {
                logger.LogError(e, "Failed to start service {Service}", Constants.LocalCacheServiceName);
                return ExitCode.ServiceOperationFailed;
            }
        }

        /// <summary>
        /// Each argument is key=value; -xml, -target and a numeric -build are required.
        /// </summary>
        public static bool TryParse(string[] args, out Dictionary<string, string> options)
        {
            options = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
            var known = new[] { UpdaterConstants.CmdXmlFeed, UpdaterConstants.CmdTargetPath, UpdaterConstants.CmdBuildNumber, UpdaterConstants.CmdLogPath, UpdaterConstants.CmdDebugMode };
            foreach (var arg in args)
            {
                var separator = arg.IndexOf('=');
                if (separator < 0 || !known.Contains(arg.Substring(0, separator), StringComparer.OrdinalIgnoreCase))
                    return false;
                options[arg.Substring(0, separator)] = arg.Substring(separator + 1).Trim('"');
            }
            return options.ContainsKey(UpdaterConstants.CmdXmlFeed) && options.ContainsKey(UpdaterConstants.CmdTargetPath)
                   && options.TryGetValue(UpdaterConstants.CmdBuildNumber, out var build) && uint.TryParse(build, out _);
        }
    }
}
