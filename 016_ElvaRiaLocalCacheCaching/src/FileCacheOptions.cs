namespace ElvaRia.LocalCache.Caching
{
    /// <summary>
    /// Settings of the file cache (AddCaching fills them in; the setup API reads them).
    /// </summary>
    public class FileCacheOptions
    {
        /// <summary>
        /// Bytes per second read from providers; zero or less for no limit.
        /// </summary>
        public long ProviderBandwidthLimit { get; set; }

        /// <summary>
        /// Smallest size in bytes a repository may be given.
        /// </summary>
        public long MinCacheStoreSize { get; set; }
    }
}
