/*
 * Holds the shared service name, domain names, local site address, default block size, and the
 * queue and cache-profile names used across the local cache.
 */
namespace ElvaRia.LocalCache.Common
{
    public static class Constants
    {
        public const string LocalCacheServiceName = "ElvaRiaLocalCache";

        /// <summary>
        /// Joined at compile time from the https scheme, a "local." prefix and
        /// LocalCacheDomainName, so changing that domain also changes this address.
        /// </summary>
        public const string SecureLocalCacheLocalSiteName = "https://local." + DomainNames.LocalCacheDomainName;

        public static int DefaultBlockSize = 16 * 1024; // 16 KB

        public static class DomainNames
        {
            public const string LocalCacheDomainName = "elvarialocalcache.example";

            public const string ElvaRiaAppDomainName = "elvariaapp.example";
        }

        public static class Web
        {
            public static class Caching
            {
                public const string NoCacheProfileName = "Never";
            }
        }

        // ReSharper disable once InconsistentNaming
        public static class JobProcessingQueues
        {
            public const string DownloadQueue = "download";
        }
    }
}
