using System;
using System.IO;
using ElvaRia.Data.Local;
using ElvaRia.Tests.UploadComponents;
using Microsoft.Win32;

namespace ElvaRia.Tests.UploadAccelerateServices
{
    /// <summary>
    /// A library server that was never activated: a binary folder, a database file and a cache folder in
    /// a temporary folder, named in HKLM SOFTWARE\ElvaRia\ElvaRia Library (and LibraryInfo), and no online
    /// account name in SOFTWARE\ElvaRia\ElvaRia Home. Everything is put back at the end.
    /// </summary>
    public sealed class UnactivatedServer : IDisposable
    {
        private const string LibraryKey = @"SOFTWARE\ElvaRia\ElvaRia Library";
        private const string HomeKey = @"SOFTWARE\ElvaRia\ElvaRia Home";
        private readonly RegistryValues library = new RegistryValues(LibraryKey, "DatabasePath", "DataPath", "LocalCachePath");
        private readonly RegistryValues home = new RegistryValues(HomeKey, "HomeAccountName", "HomeAccountPassword", "AcceleratorCleanLocalCacheOnNextStart");
        private readonly string[] libraryInfo = { LibraryInfo.BinaryDirPath, LibraryInfo.DatabaseFilePath, LibraryInfo.LocalCacheDirPath };

        public TempDir Dir { get; } = new TempDir();

        public UnactivatedServer()
        {
            Directory.CreateDirectory(Dir.File("data"));
            Directory.CreateDirectory(Dir.File("cache"));
            File.WriteAllText(Dir.File("CVDB.mdb"), "");
            library.Set("DatabasePath", Dir.File("CVDB.mdb"));
            library.Set("DataPath", Dir.File("data"));
            library.Set("LocalCachePath", Dir.File("cache"));
            using (var key = Registry.LocalMachine.CreateSubKey(HomeKey))
            {
                key.DeleteValue("HomeAccountName", false);
                key.DeleteValue("HomeAccountPassword", false);
            }
            LibraryInfo.BinaryDirPath = Dir.File("data") + Path.DirectorySeparatorChar;
            LibraryInfo.DatabaseFilePath = Dir.File("CVDB.mdb");
            LibraryInfo.LocalCacheDirPath = Dir.File("cache") + Path.DirectorySeparatorChar;
        }

        public void SetCleanFlag(int value) { home.Set("AcceleratorCleanLocalCacheOnNextStart", value); }

        public object CleanFlag
        {
            get { using (var key = Registry.LocalMachine.OpenSubKey(HomeKey)) return key.GetValue("AcceleratorCleanLocalCacheOnNextStart"); }
        }

        public void Dispose()
        {
            LibraryInfo.BinaryDirPath = libraryInfo[0];
            LibraryInfo.DatabaseFilePath = libraryInfo[1];
            LibraryInfo.LocalCacheDirPath = libraryInfo[2];
            library.Dispose();
            home.Dispose();
            Dir.Dispose();
        }
    }
}
