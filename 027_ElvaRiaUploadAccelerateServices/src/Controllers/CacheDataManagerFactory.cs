/*
 * Builds a cache data manager backed by a local directory: the parent provider goes to the
 * constructor, and the directory path is set afterwards.
 */
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRiaPackageUtil;
using System;
using System.ServiceModel;
using System.Web.Services.Protocols;

namespace ElvaRia.Upload.Accelerate.Services.Controllers
{
    public static class CacheDataManagerFactory
    {
        public static ICacheDataManager CreateLocalCacheDataManager(IServiceProvider parentProvider, string localCacheDirPath)
        {
            // The path is stored as given, without any existence check.
            return new LibraryLocalCacheDataManager(parentProvider)
            {
                LocalCacheDirPath = localCacheDirPath
            };
        }
    }
}
