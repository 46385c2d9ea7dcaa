namespace ElvaRia.Exchange.Components
{
    using System;

    using ElvaRia.Exchange.Components.Controllers;

    /// <summary>
    /// This class is a factory class used for creating different push content manager.
    /// </summary>
    public static class ExchangeContentManagerFactory
    {
        /// <summary>
        /// Create a local push content manager.
        /// Local push content manager will cache meta data and binary file into a share folder.
        /// </summary>
        public static IExchangeContentManager CreateLocalManager(IServiceProvider parentProvider, string binaryDirPath)
        {
            // binaryDirPath is the root of the cache, legacy and working folders. Those subfolders
            // are created on first use.
            return new ExchangeLocalContentManager(parentProvider)
            {
                BinaryDirPath = binaryDirPath
            };
        }
    }
}
