/*
 * Reads the library server's backup settings from a file named backupconfig.ini in the directory
 * that CvNetEx reports for the library server executable. GetConfiguration resolves that path and
 * fails if the directory is unknown or the file is absent. It then reads every line and passes
 * them to a prefix-matching parser, which fills a BackupConfiguration. The class also serves as a
 * service provider over a ServiceContainer chained to the parent provider, and it disposes that
 * container once.
 */
using System;
using System.ComponentModel.Design;
using System.IO;

using ElvaRia.Upload.Components;
using ElvaRiaPackageUtil;
using CvNetEx = ElvaRiaPackageUtil.CvNetEx;
using System.Data.OleDb;

namespace ElvaRia.Library.Components.Host.Controllers
{
    internal class LibraryLocalBackupManager : IDisposable, IServiceProvider, ElvaRia.Library.Components.Host.IBackupManager
    {
        #region Constants

        private const String DEFAULT_CONFIGURATION_FILE_NAME = "backupconfig.ini";

        #endregion Constants

        #region Members

        /// <summary>
        /// Set after the first Dispose, so later calls, including the finalizer's, skip the
        /// teardown.
        /// </summary>
        private bool disposed;
        private ServiceContainer services;

        #endregion Members

        #region IServiceProvider members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Both the public Dispose and the finalizer come here. Any exception from disposing the
        /// container is swallowed, so disposal never throws, and the flag is set either way.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    // Dispose the nested services.
                    ((IDisposable)services).Dispose();
                }
                catch
                { }

                disposed = true;
            }
        }

        /// <summary>
        /// Delegates to the container, which falls back to the parent provider given to the
        /// constructor when it holds no matching service.
        /// </summary>
        Object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }

            return null;
        }

        /// <summary>
        /// Throws DirectoryNotFoundException when no server directory is reported and
        /// FileNotFoundException when the file is missing; read errors from File.ReadAllLines
        /// propagate.
        /// </summary>
        BackupConfiguration ElvaRia.Library.Components.Host.IBackupManager.GetConfiguration()
        {
            String defaultBackupConfigurationPath = GetDefaultConfigurationFilePath();
            if (!System.IO.File.Exists(defaultBackupConfigurationPath))
            {
                throw new FileNotFoundException("Couldn't find backup configuration file at " + defaultBackupConfigurationPath);
            }

            return GetBackupConfiguration(defaultBackupConfigurationPath);
        }

        #endregion IServiceProvider members

        #region Constructor/Destructor

        public LibraryLocalBackupManager(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
        }

        ~LibraryLocalBackupManager()
        {
            Dispose(false);
        }

        #endregion Constructor/Destructor

        #region Methods/Functions

        /// <summary>
        /// A CvNetEx instance is created and disposed on each call, so every path lookup asks
        /// afresh.
        /// </summary>
        private String GetLocalServiceDirPath()
        {
            using (CvNetEx clsCvNetEx = new CvNetEx())
            {
                return clsCvNetEx.GetLibraryServerExecutableDirPath();
            }
        }

        private String GetDefaultConfigurationFilePath()
        {
            String serverDirPath = GetLocalServiceDirPath();
            if (String.IsNullOrEmpty(serverDirPath))
            {
                throw new DirectoryNotFoundException("Couldn't find server service path for backup configuration file.");
            }

            String fileName = DEFAULT_CONFIGURATION_FILE_NAME;
            return Path.Combine(serverDirPath, fileName);
        }

        /// <summary>
        /// Each line is matched against five case-sensitive key prefixes. Unrecognised lines and
        /// values that fail to parse are skipped and leave the BackupConfiguration default in
        /// place. A key that appears twice keeps its last valid value.
        /// </summary>
        private BackupConfiguration ParseBackupConfiguration(String[] lines)
        {
            BackupConfiguration configuration = new BackupConfiguration();

            foreach (String line in lines)
            {
                if (String.IsNullOrEmpty(line))
                {
                    continue;
                }

                String prefix = null;
                Int32 prefixLength = 0;

                prefix = "TargetPath=";
                prefixLength = prefix.Length;
                // The length check requires at least one character after the prefix, so a bare
                // "TargetPath=" is ignored. Only this value is trimmed, and one that trims to
                // empty is dropped.
                if (line.Length > prefixLength && line.StartsWith(prefix))
                {
                    String value = line.Substring(prefixLength);
                    value = value.Trim();
                    if (!String.IsNullOrEmpty(value))
                    {
                        configuration.TargetDirPath = value;
                    }

                    continue;
                }

                prefix = "Schedule=";
                prefixLength = prefix.Length;
                // A line starting "ScheduleFrequency=" or "ScheduleTime=" does not match here
                // because its ninth character is a letter rather than "=", so the order of these
                // checks does not change the result.
                if (line.Length > prefixLength && line.StartsWith(prefix))
                {
                    String value = line.Substring(prefixLength);

                    Boolean scheduled = false;
                    // Boolean.TryParse accepts "True" or "False" in any letter case, so
                    // "Schedule=true" sets Scheduled while "Schedule=yes" leaves it unchanged.
                    if (Boolean.TryParse(value, out scheduled))
                    {
                        configuration.Scheduled = scheduled;
                    }

                    continue;
                }

                prefix = "ScheduleFrequency=";
                prefixLength = prefix.Length;
                if (line.Length > prefixLength && line.StartsWith(prefix))
                {
                    String value = line.Substring(prefixLength);
                    ScheduleFrequency frequency = ScheduleFrequency.Monthly;
                    // Enum.TryParse matches member names case-sensitively and also accepts a
                    // member's numeric value.
                    if (Enum.TryParse<ScheduleFrequency>(value, out frequency))
                    {
                        configuration.ScheduleFrequency = frequency;
                    }

                    continue;
                }

                prefix = "ScheduleTime=";
                prefixLength = prefix.Length;
                if (line.Length > prefixLength && line.StartsWith(prefix))
                {
                    String value = line.Substring(prefixLength);
                    DateTime scheduleTime;
                    // Parsed with the current culture's date rules, so the same text can fail or
                    // give a different value under other regional settings.
                    if (DateTime.TryParse(value, out scheduleTime))
                    {
                        configuration.ScheduleTime = scheduleTime;
                    }

                    continue;
                }

                prefix = "BackupLastCompleted=";
                prefixLength = prefix.Length;
                if (line.Length > prefixLength && line.StartsWith(prefix))
                {
                    String value = line.Substring(prefixLength);
                    DateTime completedTime;
                    if (DateTime.TryParse(value, out completedTime))
                    {
                        configuration.LastCompleteTime = completedTime;
                    }

                    continue;
                }
            }

            return configuration;
        }

        /// <summary>
        /// A file with no lines throws. A file holding only blank lines passes this check and
        /// yields a configuration with all defaults.
        /// </summary>
        private BackupConfiguration GetBackupConfiguration(String filePath)
        {
            String[] lines = System.IO.File.ReadAllLines(filePath);
            if (lines == null || lines.Length <= 0)
            {
                throw new Exception("Configuration file is empty: " + filePath);
            }

            return ParseBackupConfiguration(lines);
        }


        #endregion Methods/Functions
    }
}
