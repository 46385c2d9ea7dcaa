/*
 * Creates one of three kinds of file searcher, each built from the caller's parent provider and
 * set up through property initializers with the data locations list and directory paths. Only the
 * library searcher checks its inputs first, failing fast when the binary directory or database
 * file is missing. The other two take their paths unchecked. Callers get back the interface, not
 * the concrete searcher type.
 */
using System.Collections.Generic;
using System.IO;
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRiaPackageUtil;
using System;
using System.Net.Cache;


namespace ElvaRia.Upload.Accelerate.Services.Controllers
{
    public static class FileSearcherFactory
    {
        public static IFileSearcher CreateLibraryFileSearcher(IServiceProvider parentProvider, string binaryDirPath, string databaseFilePath, List<ElvaRia.Upload.Components.Controller.Database.DataLocations> locations, string localCacheDataPath, bool dataArchiverEnabled)
        {
            // Throws before any searcher is built; a null or empty path fails the same way as a
            // missing directory.
            if (string.IsNullOrEmpty(binaryDirPath) || !Directory.Exists(binaryDirPath))
            {
                throw new DirectoryNotFoundException(string.Format("cannot find binary directory. {0}", binaryDirPath));
            }

            if (string.IsNullOrEmpty(databaseFilePath) || !File.Exists(databaseFilePath))
            {
                throw new FileNotFoundException(string.Format("cannot find database file. {0}", databaseFilePath));
            }

            // Sync status checking is always on, while cache status checking follows
            // dataArchiverEnabled.
            return new LibrarySyncCacheFileSearcher(parentProvider)
            {
                CheckCacheStatus = dataArchiverEnabled,
                CheckSyncStatus = true,
                BinaryDirPath = binaryDirPath,
                DatabaseFilePath = databaseFilePath,
                Locations = locations,
                LocalCacheDataPath = localCacheDataPath
            };
        }

        public static IFileSearcher CreateLibrarySyncFileConversionSearcher(IServiceProvider parentProvider, string binaryDirPath, string databaseFilePath, List<ElvaRia.Upload.Components.Controller.Database.DataLocations> locations, string localCacheDataPath)
        {
            // The cache path goes to LocalCacheDirPath here, rather than LocalCacheDataPath as in
            // the library searcher.
            return new LibrarySyncFileConversionSearcher(parentProvider)
            {
                BinaryDirPath = binaryDirPath,
                DatabaseFilePath = databaseFilePath,
                LocalCacheDirPath = localCacheDataPath,
                Locations = locations
            };
        }

        public static IFileSearcher CreateLocalPackageFileSearcher(IServiceProvider parentProvider, string sourceDirPath, List<ElvaRia.Upload.Components.Controller.Database.DataLocations> locations, bool packageFileCachingEnabled)
        {
            // No paths are checked here, and the flag turns caching of package files on or off.
            return new LocalPackageSearcher(parentProvider)
            {
                Locations = locations,
                SourceDirPath = sourceDirPath,
                PackageFileCachingEnabled = packageFileCachingEnabled
            };
        }
    }
}
