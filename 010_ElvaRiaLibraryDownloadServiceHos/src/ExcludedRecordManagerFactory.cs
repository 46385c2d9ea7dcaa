/*
 * Creates excluded-record managers. The three product variants take a data directory path, and the
 * general variant takes the shared dictionary of product containers. Each manager is bound to the
 * caller's container through its constructor and configured by object initializers.
 */
using ElvaRia.Library.DownloadService.Host.Controllers;
using System;
using System.Collections.Concurrent;
using System.ServiceModel;

namespace ElvaRia.Library.DownloadService.Host
{
    public static class ExcludedRecordManagerFactory
    {
        public static IExcludedRecordManager CreateMediaStoreExcludedRecordManager(IServiceProvider parentProvider, string binaryDirPath)
        {
            return new LocalMediaStoreExcludedRecordManager(parentProvider) { BinaryDirPath = binaryDirPath };
        }

        public static IExcludedRecordManager CreateExchangeExcludedRecordManager(IServiceProvider parentProvider, string binaryDirPath)
        {
            return new LocalExchangeExcludedRecordManager(parentProvider) { BinaryDirPath = binaryDirPath };
        }

        public static IExcludedRecordManager CreateWorkspaceExcludedRecordManager(IServiceProvider parentProvider, string binaryDirPath)
        {
            return new LocalWorkspaceExcludedRecordManager(parentProvider) { BinaryDirPath = binaryDirPath };
        }

        /// <summary>
        /// The dictionary is passed by reference, so the manager sees product containers added
        /// after it is created.
        /// </summary>
        public static IExcludedRecordManager CreateGeneralExcludedRecordManager(IServiceProvider parentProvider, ConcurrentDictionary<ProductTypes, IServiceProvider> providers)
        {
            return new LocalGeneralExcludedRecordManager(parentProvider) { Providers = providers };
        }
    }
}
