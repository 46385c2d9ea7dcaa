using System;
using System.Collections.Concurrent;
using System.IO;
using System.Security.Cryptography;
using System.Text;
using System.Threading;
using ElvaRia.Data.Local;
using ElvaRia.Data.Local.Controllers;
using ElvaRiaPackageUtil;
using Xunit;

namespace ElvaRia.Tests.DataLocal
{
    /// <summary>
    /// Reload on database change (LibraryDataProvider) and change detection (FileChangeMonitor) on
    /// real temp files.
    /// </summary>
    public class ChangeTrackingTests : IDisposable
    {
        private readonly string file = Path.Combine(Path.GetTempPath(), "edc_" + Guid.NewGuid().ToString("N") + ".mdb");

        public ChangeTrackingTests()
        {
            File.WriteAllText(file, "first");
        }

        public void Dispose()
        {
            try { File.Delete(file); } catch (IOException) { }
        }

        /// <summary>
        /// A data source made for the test: counts its loads per database file.
        /// </summary>
        public class CountingSource : ILibraryDataSource
        {
            public static readonly ConcurrentDictionary<string, int> Loads = new ConcurrentDictionary<string, int>();

            public string DatabaseFilePath { get; set; }
            public string BinaryDirPath { get; set; }
            public ElvaRiaVideo RawData { get { return null; } }

            public void LoadLibraryContent()
            {
                Loads.AddOrUpdate(DatabaseFilePath, 1, (k, n) => n + 1);
            }
        }

        [Fact]
        public void ProviderReloadsOnlyWhenTheFileChanges()
        {
            var provider = new LibraryDataProvider<CountingSource> { DatabaseFilePath = file, BinaryDirPath = "bin" };

            CountingSource first = provider.GetLibraryDataSource(true);
            Assert.Same(first, provider.GetLibraryDataSource(true));
            Assert.Equal("bin", first.BinaryDirPath);

            CountingSource old = null;
            provider.DataSourceChanged += (s, e) => old = e.OldDataSource;
            bool writeDuringLoad = true;
            provider.DataSourceChanging += (s, e) => { if (writeDuringLoad) File.SetLastWriteTime(file, DateTime.Now.AddMinutes(2)); writeDuringLoad = false; };
            File.SetLastWriteTime(file, DateTime.Now.AddMinutes(1));
            CountingSource second = provider.GetLibraryDataSource(true);

            Assert.NotSame(first, second);
            Assert.Same(first, old);
            Assert.NotSame(second, provider.GetLibraryDataSource(true));
            Assert.Equal(3, CountingSource.Loads[file]);
        }

        [Fact]
        public void ProviderCollapsesABurstOfRequestsIntoOneLoad()
        {
            var provider = new LibraryDataProvider<CountingSource> { DatabaseFilePath = file };
            var loaded = new ManualResetEventSlim();
            provider.DataSourceChanged += (s, e) => loaded.Set();

            for (int i = 0; i < 8; i++)
                provider.GetLibraryDataSource();

            Assert.True(loaded.Wait(10000));
            Thread.Sleep(500);
            Assert.Equal(1, CountingSource.Loads[file]);
            Assert.NotNull(provider.GetLibraryDataSource());
        }

        [Fact]
        public void FileMonitorReportsTheNewChecksumOnceTheFileSettles()
        {
            var stamps = new BlockingCollection<Guid>();
            IDataChangeMonitor monitor = DataChangeMonitorFactory.CreateFileChangeMonitor(null, file, 100, false);
            monitor.DataChanged += (s, e) => stamps.Add(e.DataStamp);
            monitor.StartMonitoring();
            try
            {
                Guid stamp;
                Assert.True(stamps.TryTake(out stamp, 10000));
                Assert.Equal(Md5(file), stamp);

                File.WriteAllText(file, "second");
                Assert.True(stamps.TryTake(out stamp, 10000));
                Assert.Equal(Md5(file), stamp);
            }
            finally
            {
                ((IDisposable)monitor).Dispose();
            }
        }

        private static Guid Md5(string path)
        {
            using (MD5 md5 = MD5.Create())
            {
                var hex = new StringBuilder();
                foreach (byte b in md5.ComputeHash(File.ReadAllBytes(path)))
                    hex.Append(b.ToString("x2"));
                return new Guid(hex.ToString());
            }
        }
    }
}
