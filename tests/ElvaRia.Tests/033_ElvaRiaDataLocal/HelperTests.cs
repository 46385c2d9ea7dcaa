using System;
using System.Collections.Generic;
using System.IO;
using System.Linq;
using ElvaRia.Data.Local;
using ElvaRia.Data.Local.Grouping;
using Microsoft.Win32;
using Xunit;

namespace ElvaRia.Tests.DataLocal
{
    /// <summary>
    /// Retry, grouping and named-mutex helpers of the data layer.
    /// </summary>
    public class HelperTests
    {
        private static void TryToDo(Action action, int timeout, int interval)
        {
            LibraryFixture.Call(typeof(DirectLibraryDataSource).Assembly.GetType("ElvaRia.Data.Local.ActionExtension"), null, "TryToDo", action, timeout, interval);
        }

        [Fact]
        public void TryToDoRetriesUntilTheActionSucceeds()
        {
            int calls = 0;
            TryToDo(() => { if (++calls < 3) throw new IOException("busy"); }, 5000, 10);
            Assert.Equal(3, calls);
        }

        [Fact]
        public void TryToDoRethrowsOncePastItsTimeout()
        {
            int calls = 0;
            var ex = Assert.Throws<IOException>(() => TryToDo(() => { calls++; throw new IOException("locked " + calls); }, 100, 20));
            Assert.True(calls > 1);
            Assert.Equal("locked " + calls, ex.Message);
        }

        public class Item : IObjectWithKey<string> { public string Key { get; set; } }
        public class Set : IObjectSet<string, Item> { public List<Item> Elements { get; set; } }
        public class Member : IAffinityGroupMember<string, Item> { public string Key { get; set; } public IEnumerable<Item> Elements { get; set; } }
        public class Group : IAffinityGroup<string, Item, Member> { public string Key { get; set; } public IEnumerable<Member> Members { get; set; } }

        private static Set MakeSet(params string[] keys)
        {
            return new Set { Elements = keys.Select(k => new Item { Key = k }).ToList() };
        }

        [Fact]
        public void AffinityGroupsHoldEveryKeyThatSharesASet()
        {
            var groups = AffinityGroupMaker.Group<string, Item, Set, Member, Group>(new[] { MakeSet("a", "b"), MakeSet("b", "c"), MakeSet("d") }).ToList();

            Assert.Equal(new[] { "a", "b", "c", "d" }, groups.Select(g => g.Key));
            Assert.Equal(new[] { "a", "b", "c" }, groups.Single(g => g.Key == "b").Members.Select(m => m.Key).OrderBy(k => k));
            Assert.Equal(2, groups.Single(g => g.Key == "b").Members.Single(m => m.Key == "b").Elements.Count());
            Assert.Equal(new[] { "a", "b" }, groups.Single(g => g.Key == "a").Members.Select(m => m.Key).OrderBy(k => k));
            Assert.Equal(new[] { "d" }, groups.Single(g => g.Key == "d").Members.Select(m => m.Key));
        }

        [Fact]
        public void CreateMutexGivesANamedMutexOtherHandlesShare()
        {
            string name = "ElvaRiaDataLocalTest_" + Guid.NewGuid().ToString("N");
            using (var mutex = WaitHandleCreator.CreateMutex(name))
            {
                Assert.True(mutex.WaitOne(1000));
                bool createdNew;
                using (var second = new System.Threading.Mutex(false, name, out createdNew))
                    Assert.False(createdNew);
                mutex.ReleaseMutex();
            }
        }
    }

    /// <summary>
    /// LibraryInfo reads the library paths from HKLM SOFTWARE\ElvaRia\ElvaRia Library once, in its
    /// type initializer; the test runs that initializer again after seeding the values.
    /// </summary>
    [Collection("ElvaRiaLibraryRegistry")]
    public class LibraryInfoTests : IDisposable
    {
        private const string KEY = @"SOFTWARE\ElvaRia\ElvaRia Library";
        private static readonly string[] Names = { "DatabasePath", "DataPath", "LocalCachePath" };
        private readonly object[] saved = new object[Names.Length];
        private readonly string dir = Path.Combine(Path.GetTempPath(), "edi_" + Guid.NewGuid().ToString("N")) + Path.DirectorySeparatorChar;

        public LibraryInfoTests()
        {
            Directory.CreateDirectory(dir);
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(KEY))
                for (int i = 0; i < Names.Length; i++) { saved[i] = key.GetValue(Names[i]); key.DeleteValue(Names[i], false); }
        }

        public void Dispose()
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(KEY))
                for (int i = 0; i < Names.Length; i++)
                    if (saved[i] == null) key.DeleteValue(Names[i], false); else key.SetValue(Names[i], saved[i]);
            typeof(LibraryInfo).TypeInitializer.Invoke(null, null);
            try { Directory.Delete(dir, true); } catch (IOException) { }
        }

        [Fact]
        public void PathsComeFromTheLibraryKeyAndTheCacheFallsBackToTheDataPath()
        {
            File.WriteAllText(dir + "CVDB.mdb", "");
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(KEY))
            {
                key.SetValue("DatabasePath", dir + "CVDB.mdb");
                key.SetValue("DataPath", dir + "Data");
            }

            typeof(LibraryInfo).TypeInitializer.Invoke(null, null);

            Assert.True(LibraryInfo.IsLibraryServer);
            Assert.Equal(dir + "CVDB.mdb", LibraryInfo.DatabaseFilePath);
            Assert.Equal(dir + "Data" + Path.DirectorySeparatorChar, LibraryInfo.BinaryDirPath);
            Assert.Equal(LibraryInfo.BinaryDirPath, LibraryInfo.LocalCacheDirPath);
        }
    }
}
