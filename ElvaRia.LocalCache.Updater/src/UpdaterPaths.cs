using System.Collections.Generic;
using System.IO;
using ElvaRia.LocalCache.Common.Config.Application;

namespace ElvaRia.LocalCache.Updater
{
    /// <summary>
    /// The folders the update tasks work on: the install folder, the new update folder, and its
    /// Backup and Temp siblings.
    /// </summary>
    public class UpdaterPaths : IApplicationPaths
    {
        public UpdaterPaths(string basePath, string newUpdate, string logs)
        {
            Base = basePath;
            NewUpdate = newUpdate;
            Logs = logs;
            var parent = Path.GetDirectoryName(newUpdate);
            Backup = Path.Combine(parent, "Backup");
            Temp = Path.Combine(parent, "Temp");
        }

        public string Logs { get; set; }
        public string Cache => null;
        public string Data => null;
        public string Base { get; }
        public string Temp { get; }
        public string Backup { get; }
        public string NewUpdate { get; }

        public void CreatePaths()
        {
            foreach (var path in GetAllPaths())
                Directory.CreateDirectory(path);
        }

        public IEnumerable<string> GetAllPaths() => new[] { Base, NewUpdate, Backup, Temp, Logs };
    }
}
