using System;
using System.IO;
using System.ServiceModel;

using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Accelerate.Extensions;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Data;

namespace ElvaRia.Upload.Accelerate.Clients.Controllers
{
    public static class CacheDataManagerFactory
    {
        /// <summary>
        /// Creates a cache data manager over the library file data service of the COSA host.
        /// </summary>
        public static ICacheDataManager CreateRemoteCacheDataManager(IServiceProvider parentProvider, Uri hostUri)
        {
            return new RemoteCacheDataManager(parentProvider, hostUri);
        }
    }

    /// <summary>
    /// The converted files cached on the COSA host, by checksum and location (sent as the
    /// resolution of the same number).
    /// </summary>
    internal class RemoteCacheDataManager : RemoteHostClient, ICacheDataManager
    {
        public RemoteCacheDataManager(IServiceProvider parentProvider, Uri hostUri)
            : base(parentProvider, hostUri)
        {
        }

        /// <summary>
        /// Null when the host has no cached copy (it answers with a string fault).
        /// </summary>
        Stream ICacheDataManager.GetCacheData(Guid checksum, DataLocations location)
        {
            try
            {
                return ReadThrough(new LibraryFileDataServiceClientProxy(this, hostUri), proxy => proxy.GetLibraryCacheData(checksum, location.ConvertToResolution()));
            }
            catch (FaultException<string>)
            {
                return null;
            }
        }

        void ICacheDataManager.SaveCacheData(Stream source, long size, Guid checksum, DataLocations location)
        {
            using (var proxy = new LibraryFileDataServiceClientProxy(this, hostUri))
            {
                string extension = FilePathFinder.GetConvertedFileExtension(location);
                proxy.SaveLibraryCacheData(checksum, false, extension, 0, size, location.ToString(), source);
            }
        }

        void ICacheDataManager.CleanCacheData(Guid checksum)
        {
            using (var proxy = new LibraryFileDataServiceClientProxy(this, hostUri))
            {
                proxy.CleanLibraryCacheData(checksum);
            }
        }

        bool ICacheDataManager.IsCacheExisted(Guid checksum, DataLocations location)
        {
            using (var proxy = new LibraryFileDataServiceClientProxy(this, hostUri))
            {
                LibraryDataMessageContract info = proxy.GetLibraryCacheDataInfo(checksum, location.ConvertToResolution());
                return info != null && info.Exists;
            }
        }
    }
}
