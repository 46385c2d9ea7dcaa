using System;
using System.Collections.Generic;
using System.IO;
using ElvaRia.LocalCache.Common.Config.Application;

namespace ElvaRia.LocalCache
{
    /// <summary>
    /// Base is the program's folder, without the trailing separator that AppDomain's BaseDirectory
    /// has (the updater's relative paths would otherwise lead out of Backup); Data, Cache, Logs,
    /// Temp, Backup and NewUpdate are folders of the data path (relative to the common application
    /// data folder unless rooted), outside the install folder that the updater empties. The
    /// updater finds Backup and Temp beside NewUpdate.
    /// </summary>
    public class ApplicationPaths : IApplicationPaths
    {
        public ApplicationPaths(string basePath, string dataPath)
        {
            Base = basePath.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar);
            var root = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), dataPath);
            Data = Path.Combine(root, "Data");
            Cache = Path.Combine(root, "Cache");
            Logs = Path.Combine(root, "Logs");
            Temp = Path.Combine(root, "Temp");
            Backup = Path.Combine(root, "Backup");
            NewUpdate = Path.Combine(root, "NewUpdate");
        }

        public string Logs { get; set; }
        public string Cache { get; }
        public string Data { get; }
        public string Base { get; }
        public string Temp { get; }
        public string Backup { get; }
        public string NewUpdate { get; }

        public void CreatePaths()
        {
            foreach (var path in GetAllPaths())
            {
                Directory.CreateDirectory(path);
            }
        }

        public IEnumerable<string> GetAllPaths() => new[] { Data, Cache, Logs, Temp, Backup, NewUpdate };
    }
}
