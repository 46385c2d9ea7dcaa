/*
 * Builds online data archivers that cache data under a local directory. Each public factory
 * returns a LocalCachingManager limited to one try, whose DefaultProcessorCreator builds a
 * thread-pool controller from a service provider using the settings captured here.
 */
using System;

namespace ElvaRia.Upload.Components.Controller.Files
{
	public static class LocalCacheDataArchiverFactory
	{
        /// <summary>
        /// Uses the standard caching controller, which can skip caching when a higher quality cache
        /// already exists.
        /// </summary>
        public static IOnlineDataArchiver CreateLocalCacheDataArchiver(IServiceProvider parentProvider, String localCacheDataDirPath, Boolean removeSourceFile, Boolean skipCachingIfHigherQualityCacheExists)
        {
            return new LocalCachingManager(parentProvider)
            {
                DefaultProcessorCreator = GetDefaultCachingCreator(localCacheDataDirPath, removeSourceFile, skipCachingIfHigherQualityCacheExists),
                MaxNumberOfTry = 1
            };
        }

        public static IOnlineDataArchiver CreateLocalSyncCacheDataArchiver(IServiceProvider parentProvider, String localCacheDataDirPath, Boolean removeSourceFile)
        {
            return new LocalCachingManager(parentProvider)
            {
                DefaultProcessorCreator = GetSyncCachingCreator(localCacheDataDirPath, removeSourceFile),
                MaxNumberOfTry = 1
            };
        }

        /// <summary>
        /// The lambda captures the three settings, so every controller it builds shares them; the
        /// provider comes from whoever invokes the delegate.
        /// </summary>
        static Func<IServiceProvider, ProcessControllerInThreadPool> GetDefaultCachingCreator(String localCacheDataDirPath, Boolean removeSourceFile, Boolean skipCachingIfHigherQualityCacheExists)
        {
            return (parentProvider) => new LocalH264FileCachingController(parentProvider)
            {
                LocalCacheRootPath = localCacheDataDirPath,
                RemoveSourceDataAfterCaching = removeSourceFile,
                SkipCachingIfHigherQualityCacheExists = skipCachingIfHigherQualityCacheExists
            };
        }

        /// <summary>
        /// Same pattern for the synchronization controller, which has no skip option.
        /// </summary>
        static Func<IServiceProvider, ProcessControllerInThreadPool> GetSyncCachingCreator(String localCacheDataDirPath, Boolean removeSourceFile)
        {
            return (parentProvider) => new LocalH264FileSynchronizationCachingController(parentProvider)
            {
                LocalCacheRootDirPath = localCacheDataDirPath,
                RemoveSourceDataAfterCaching = removeSourceFile
            };
        }
    }
}
