using System;
using System.Collections.Generic;
using System.IO;
using System.IO.Compression;
using System.Linq;
using System.Security.Cryptography;
using System.Threading;
using System.Threading.Tasks;
using ElvaRia.LocalCache.Common.Application;
using ElvaRia.LocalCache.Common.Config.Application;
using ElvaRia.LocalCache.Common.Data;
using ElvaRia.LocalCache.Common.Http;
using ElvaRia.LocalCache.Common.ProcessManager;
using ElvaRia.LocalCache.Common.Proxy;
using ElvaRia.LocalCache.Common.Updater;
using ElvaRia.LocalCache.Common.Updater.Enums;
using ElvaRia.LocalCache.Common.Updater.Exceptions;
using ElvaRia.LocalCache.Common.Updater.Extensions;
using ElvaRia.LocalCache.Common.Updater.Models;
using ElvaRia.LocalCache.Common.Updater.Models.TaskConfiguration;
using Program = ElvaRia.LocalCache.Updater.Program;
using UpdaterPaths = ElvaRia.LocalCache.Updater.UpdaterPaths;
using ElvaRia.Stubs.LocalCacheCloud;
using Microsoft.Extensions.Logging.Abstractions;
using Xunit;
using ExitCode = ElvaRia.LocalCache.Common.Updater.UpdaterConstants.ExitCode;

namespace ElvaRia.Tests.LocalCacheCommon
{
    public class UpdaterTests
    {
        private const string Feed = @"<updateFeed>
  <dataUpdateTask><updateCondition target=""a.db"" baseBuildNumber=""100"" updateBuildNumber=""200"" /><updateCondition target=""b.db"" baseBuildNumber=""120"" updateBuildNumber=""200"" /><updateCondition target=""c.db"" baseBuildNumber=""150"" updateBuildNumber=""200"" /></dataUpdateTask>
  <configUpdateTask><updateCondition target=""app.config"" baseBuildNumber=""130"" updateBuildNumber=""200"" /></configUpdateTask>
</updateFeed>";

        private static byte[] Zip(params (string Name, string Content)[] entries)
        {
            using (var stream = new MemoryStream())
            {
                using (var archive = new ZipArchive(stream, ZipArchiveMode.Create, true))
                    foreach (var entry in entries)
                        using (var writer = new StreamWriter(archive.CreateEntry(entry.Name).Open()))
                            writer.Write(entry.Content);
                return stream.ToArray();
            }
        }

        private static UpdaterPaths Layout(TempFolder temp) => new UpdaterPaths(temp.Combine("app"), temp.Combine("data", "NewUpdate"), temp.Combine("logs"));

        [Fact]
        public void FeedKeepsConditionsFromTheInstalledBuildAndRefusesBuildZero()
        {
            using (var temp = new TempFolder())
            {
                var feed = temp.Write("feed.xml", Feed);
                var factory = new UpdaterTaskFactory(Layout(temp), NullLoggerFactory.Instance);

                var tasks = factory.LoadTasksFromXmlFeed(feed, 120);

                Assert.Equal(new[] { UpdaterTaskType.DataUpdate, UpdaterTaskType.DataUpdate, UpdaterTaskType.ConfigUpdate }, tasks.Select(t => t.TaskType).ToArray());
                Assert.Throws<UpdaterException>(() => factory.LoadTasksFromXmlFeed(feed, 0));
                Assert.Throws<UpdaterException>(() => factory.CreateTask(UpdaterTaskType.GetUpdate, "not a configuration"));
                Assert.True(factory.CanUpdate);
                Assert.False(factory.CanUpdate);
                factory.CanUpdate = true;
                Assert.True(factory.CanUpdate);
            }
        }

        [Fact]
        public async Task GetUpdateDownloadsChecksAndExtractsThePackage()
        {
            using (var temp = new TempFolder())
            using (var cloud = new LocalCacheCloudServer().Start())
            {
                var package = Zip(("update-2.0/app.dll", "v2"), ("update-2.0/Updater/AppUpdateFeed.xml", Feed));
                cloud.Map("GET", "/files/update-2.0.zip", c =>
                {
                    c.Response.ContentLength64 = package.Length;
                    c.Response.OutputStream.Write(package, 0, package.Length);
                    c.Response.Close();
                });
                var paths = Layout(temp);
                temp.Write(Path.Combine(paths.NewUpdate, "stale.dll"), "old");
                var clients = new WebClientFactory(new ProxyProvider(new LiteDbObjectStore(new LiteDbRepositoryFactory(temp.Path, "data.db"))), new ApplicationInformation("LocalCache", "1.0"));
                var factory = new UpdaterTaskFactory(clients, paths, NullLoggerFactory.Instance);
                var progress = new List<DownloadProgressInfo>();
                string Hash(HashAlgorithm algorithm) => BitConverter.ToString(algorithm.ComputeHash(package)).Replace("-", "");

                var mismatch = new GetUpdateConfiguration { Url = new Uri(cloud.BaseUrl + "/files/update-2.0.zip"), Checksum = Hash(MD5.Create()).Substring(1) + "0" };
                await Assert.ThrowsAsync<UpdaterException>(() => factory.CreateTask(UpdaterTaskType.GetUpdate, mismatch).Execute(CancellationToken.None));
                Assert.True(File.Exists(Path.Combine(paths.NewUpdate, "stale.dll")));

                var config = new GetUpdateConfiguration { Url = mismatch.Url, Checksum = Hash(SHA256.Create()), Progress = new SyncProgress(progress) };
                await factory.CreateTask(UpdaterTaskType.GetUpdate, config).Execute(CancellationToken.None);

                Assert.Equal("v2", File.ReadAllText(Path.Combine(paths.NewUpdate, "app.dll")));
                Assert.True(File.Exists(Path.Combine(paths.NewUpdate, "Updater", "AppUpdateFeed.xml")));
                Assert.False(File.Exists(Path.Combine(paths.NewUpdate, "stale.dll")));
                Assert.Equal(100, progress.Last().Percentage);
            }
        }

        private class SyncProgress : IProgress<DownloadProgressInfo>
        {
            private readonly List<DownloadProgressInfo> _reports;
            public SyncProgress(List<DownloadProgressInfo> reports) { _reports = reports; }
            public void Report(DownloadProgressInfo value) => _reports.Add(value);
        }

        [Fact]
        public void ZipEntryOutsideTheFolderIsRefused()
        {
            using (var temp = new TempFolder())
            using (var archive = new ZipArchive(new MemoryStream(Zip(("../evil.dll", "x")))))
            {
                Assert.Throws<IOException>(() => archive.ExtractToDirectory(temp.Combine("out"), "pkg"));
                Assert.False(File.Exists(temp.Combine("evil.dll")));
            }
        }

        /// <summary>Installed app (build 120) and the extracted update with the updater in its Updater folder.</summary>
        private static (UpdaterPaths Paths, string UpdaterFolder, string Feed) Prepare(TempFolder temp)
        {
            var paths = Layout(temp);
            temp.Write(Path.Combine(paths.Base, "app.dll"), "v1");
            temp.Write(Path.Combine(paths.Base, "lib", "core.dll"), "v1");
            temp.Write(Path.Combine(paths.Base, "b.db"), "data v1");
            temp.Write(Path.Combine(paths.NewUpdate, "app.dll"), "v2");
            temp.Write(Path.Combine(paths.NewUpdate, "lib", "core.dll"), "v2");
            temp.Write(Path.Combine(paths.Temp, "update-2.0.zip"), "package");
            var updaterFolder = Path.Combine(paths.NewUpdate, "Updater");
            temp.Write(Path.Combine(updaterFolder, "ElvaRia.LocalCache.Updater.exe"), "updater");
            var feed = temp.Write(Path.Combine(updaterFolder, "AppUpdateFeed.xml"), Feed.Replace("a.db", "b.db").Replace("c.db", "b.db").Replace("app.config", "b.db"));
            return (paths, updaterFolder, feed);
        }

        [Fact]
        public void UpdaterReplacesTheApplicationAndCleansUp()
        {
            using (var temp = new TempFolder())
            {
                var (paths, updaterFolder, feed) = Prepare(temp);

                var exitCode = Program.Run(feed, 120, updaterFolder, paths, NullLoggerFactory.Instance, NullLogger.Instance);

                Assert.Equal(ExitCode.NoError, exitCode);
                Assert.Equal("v2", File.ReadAllText(Path.Combine(paths.Base, "app.dll")));
                Assert.Equal("v2", File.ReadAllText(Path.Combine(paths.Base, "lib", "core.dll")));
                Assert.False(File.Exists(Path.Combine(paths.Base, "ElvaRia.LocalCache.Updater.exe")));
                Assert.Equal("data v1", File.ReadAllText(Path.Combine(paths.Backup, "b.db")));
                Assert.Empty(Directory.GetFileSystemEntries(paths.Temp));
            }
        }

        [Fact]
        public void FailedCopyRollsTheApplicationBack()
        {
            using (var temp = new TempFolder())
            {
                var (paths, updaterFolder, feed) = Prepare(temp);
                temp.Write(Path.Combine(paths.Base, "readme.txt"), "kept");
                temp.Write(Path.Combine(paths.NewUpdate, "readme.txt", "plugin.dll"), "v2");

                var exitCode = Program.Run(feed, 120, updaterFolder, paths, NullLoggerFactory.Instance, NullLogger.Instance);

                Assert.Equal(ExitCode.AppUpdateFailed, exitCode);
                Assert.Equal("v1", File.ReadAllText(Path.Combine(paths.Base, "app.dll")));
                Assert.Equal("v1", File.ReadAllText(Path.Combine(paths.Base, "lib", "core.dll")));
            }
        }

        [Fact]
        public void UpdaterExitCodesForBadArgumentsAndMissingFeed()
        {
            using (var temp = new TempFolder())
            {
                var (paths, updaterFolder, _) = Prepare(temp);
                Assert.Equal(ExitCode.UnrecognizedCommandArguments, Program.Main(new[] { "-xml=feed.xml", "-target=/app" }));
                Assert.Equal(ExitCode.UnrecognizedCommandArguments, Program.Main(new[] { "-xml=feed.xml", "-target=/app", "-build=12", "-force" }));
                Assert.Equal(ExitCode.UpdatePreparationFailed, Program.Run(temp.Combine("missing.xml"), 120, updaterFolder, paths, NullLoggerFactory.Instance, NullLogger.Instance));
                Assert.Equal("v1", File.ReadAllText(Path.Combine(paths.Base, "app.dll")));
            }
        }

        [Fact]
        public async Task ProcessFactoryRunsTheUpdaterAndReportsItsExitCode()
        {
            var exe = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "ElvaRia.LocalCache.Updater.exe");
            var exited = new TaskCompletionSource<int>();

            new ProcessFactory().CreateProcess(new ProcessConfig { ProcessName = exe, Arguments = "-xml=\"a b.xml\" -unknown=1" }, code => exited.TrySetResult(code)).Run();

            Assert.Same(exited.Task, await Task.WhenAny(exited.Task, Task.Delay(60000)));
            Assert.Equal(ExitCode.UnrecognizedCommandArguments, await exited.Task);
        }
    }
}
