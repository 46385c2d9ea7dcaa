/*
 * Builds updater tasks and holds shared updater state. CreateTask maps a task type and parameter
 * to a GetUpdate, AppUpdate or Cleanup task, using folders from IApplicationPaths.
 * LoadTasksFromXmlFeed turns an XML feed into data and config update tasks for the installed
 * build. CurrentState is written by the app update tasks this factory creates, and CanUpdate hands
 * out a one-time permission under a lock.
 */
using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ElvaRia.LocalCache.Common.Config.Application;
using ElvaRia.LocalCache.Common.Http;
using ElvaRia.LocalCache.Common.Updater.Enums;
using ElvaRia.LocalCache.Common.Updater.Exceptions;
using ElvaRia.LocalCache.Common.Updater.Extensions;
using ElvaRia.LocalCache.Common.Updater.Models.TaskConfiguration;
using ElvaRia.LocalCache.Common.Updater.Models.Xml;
using ElvaRia.LocalCache.Common.Updater.Tasks;
using ElvaRia.LocalCache.Common.Utils;
using Microsoft.Extensions.Logging;

namespace ElvaRia.LocalCache.Common.Updater
{
    public class UpdaterTaskFactory : IUpdaterTaskFactory
    {
        /// <summary>
        /// Static, so one value is shared by every factory instance.
        /// </summary>
        public static bool? AutoUpdateSucceed { get; set; }
        public UpdaterStatus CurrentState { get; set; }
        public bool CanUpdate
        {
            get
            {
                lock (_lock)
                {
                    // Read-and-clear: a read that finds true returns true and resets the flag, so
                    // two concurrent callers cannot both get true. For example, after setting it
                    // true, the next read gives true and the one after gives false.
                    var result = _canUpdate;
                    if (_canUpdate)
                    {
                        _canUpdate = false;
                    }

                    return result;
                }  
            }
            set
            {
                lock (_lock)
                {
                    _canUpdate = value;
                }  
            }
        }
        private readonly object _lock = new object();
        /// <summary>
        /// Starts true, so the first CanUpdate read on each instance succeeds.
        /// </summary>
        private bool _canUpdate = true;

        private readonly IWebClientFactory _webClientFactory;
        private readonly IApplicationPaths _applicationPaths;

        private readonly ILoggerFactory _loggerFactory;
        private readonly ILogger<UpdaterTaskFactory> _logger;

        public UpdaterTaskFactory(
            IApplicationPaths applicationPaths,
            ILoggerFactory loggerFactory)
        {
            _applicationPaths = applicationPaths;
            _loggerFactory = loggerFactory;
            _logger = loggerFactory.CreateLogger<UpdaterTaskFactory>();
        }

        /// <summary>
        /// With the shorter constructor _webClientFactory stays null, and GetUpdate tasks from that
        /// instance receive null.
        /// </summary>
        public UpdaterTaskFactory(
            IWebClientFactory webClientFactory,
            IApplicationPaths applicationPaths,
            ILoggerFactory loggerFactory) : this(applicationPaths, loggerFactory)
        {
            _webClientFactory = webClientFactory;
        }

        public IUpdateTask CreateTask(UpdaterTaskType type, object parameter = null)
        {
            switch (type)
            {
                case UpdaterTaskType.GetUpdate:
                    // GetUpdate needs a GetUpdateConfiguration; any other parameter, including
                    // null, throws UpdaterException.
                    if (parameter is GetUpdateConfiguration guc)
                    {
                            return new GetUpdateTask(
                            guc,
                            _applicationPaths.Temp,
                            _applicationPaths.NewUpdate,
                            _webClientFactory,
                            _loggerFactory);
                    }

                    throw new UpdaterException("Failed to create download task due to invalid parameter");

                case UpdaterTaskType.AppUpdate:
                    // For AppUpdate, the string parameter becomes the AppUpdateTask's excluded
                    // folder.
                    if (parameter is string file)
                    {
                        return new AppUpdateTask(
                            this,
                            _applicationPaths.NewUpdate,
                            _applicationPaths.Base,
                            file,
                            _applicationPaths.Backup,
                            _loggerFactory);
                    }

                    throw new UpdaterException("Failed to create file update task due to invalid parameter");

                case UpdaterTaskType.Cleanup:
                    return new CleanupTask(_applicationPaths.Temp, _loggerFactory);
            }

            // Types with no case here, such as DataUpdate and ConfigUpdate, return null;
            // LoadTasksFromXmlFeed builds those instead.
            return null;
        }

        public List<IUpdateTask> LoadTasksFromXmlFeed(string xmlFile, uint buildNumber)
        {
            if (string.IsNullOrWhiteSpace(xmlFile))
            {
                throw new ArgumentNullException("xmlFile is invalid.");
            }

            // Zero is rejected; with zero, every uint BaseBuildNumber would pass the >= filter
            // below.
            if (buildNumber == 0)
            {
                throw new UpdaterException("Current installed build number is unknown.");
            }

            if (!File.Exists(xmlFile))
            {
                throw new FileNotFoundException("Xml update feed could not be found.", xmlFile);
            }

            var updateTasks = XmlHelper.DeserializeFromFile<UpdateFeed>(xmlFile);
            
            var tasks = new List<IUpdateTask>();
            
            if (updateTasks.DataUpdateTask?.UpdateConditions != null)
            {
                // Keeps conditions whose BaseBuildNumber is at least the installed build: with
                // build 120, conditions with bases 100, 120 and 130 yield tasks for 120 and 130
                // only. Each task gets the condition's Target and UpdateBuildNumber plus the base
                // and backup folders.
                tasks.AddRange(updateTasks
                    .DataUpdateTask
                    .UpdateConditions
                    .Where(t => t.BaseBuildNumber >= buildNumber)
                    .Select(dut => new DataUpdateTask(dut.UpdateBuildNumber, dut.Target, _applicationPaths.Base, _applicationPaths.Backup)));
                _logger.LogDebug("Data update tasks are loaded.");
            }

            // Config tasks are appended after all data tasks, so the list holds data tasks first,
            // then config tasks, each in feed order.
            if (updateTasks.ConfigUpdateTask?.UpdateConditions != null)
            {
                tasks.AddRange(updateTasks
                    .ConfigUpdateTask
                    .UpdateConditions
                    .Where(t => t.BaseBuildNumber >= buildNumber)
                    .Select(cut => new ConfigUpdateTask(cut.UpdateBuildNumber, cut.Target, _applicationPaths.Base, _applicationPaths.Backup)));
                _logger.LogDebug("Config update tasks are loaded.");
            }
            
            return tasks;
        }
    }
}
