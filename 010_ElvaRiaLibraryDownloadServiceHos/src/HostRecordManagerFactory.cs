/*
 * Creates record managers. The three product variants are bound to the caller's container with a
 * data directory path. The general variant gets the shared dictionary of product containers, which
 * it holds by reference.
 */
using ElvaRia.Library.DownloadService.Host.Controllers;
using System;
using System.Collections.Concurrent;
using System.ServiceModel;
using System.Xml.Serialization;

namespace ElvaRia.Library.DownloadService.Host
{
    public static class HostRecordManagerFactory
    {
        public static IRecordManager CreateMediaStoreRecordManager(IServiceProvider parentProvider, string binaryDirPath)
        {
            return new LocalMediaStoreRecordManager(parentProvider) { BinaryDirPath = binaryDirPath };
        }

        public static IRecordManager CreateExchangeRecordManager(IServiceProvider parentProvider, string binaryDirPath)
        {
            return new LocalExchangeRecordManager(parentProvider) { BinaryDirPath = binaryDirPath };
        }

        public static IRecordManager CreateWorkspaceRecordManager(IServiceProvider parentProvider, string binaryDirPath)
        {
            return new LocalWorkspaceRecordManager(parentProvider) { BinaryDirPath = binaryDirPath };
        }

        public static IRecordManager CreateGeneralRecordManager(IServiceProvider parentProvider, ConcurrentDictionary<ProductTypes, IServiceProvider> providers)
        {
            // Only the dictionary is set here, with no data directory.
            return new LocalGeneralRecordManager(parentProvider) { Providers = providers };
        }
    }
}
