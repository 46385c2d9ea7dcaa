/*
 * Creates download managers. Each product variant is bound to the caller's container and gets a
 * data directory plus limits on processing and waiting items. In HostServiceProvider those limits
 * come from the MaxProcessingItems and MaxWaitingItems settings. The general variant gets the
 * shared dictionary of product containers instead.
 */
using ElvaRia.Library.DownloadService.Host.Controllers;
using System;
using System.Collections.Concurrent;
using System.ServiceModel;
using System.Xml.Serialization;

namespace ElvaRia.Library.DownloadService.Host
{
    public static class HostDownloadManagerFactory
    {

        /// <summary>
        /// Values are set by object initializers after the constructor runs, so the constructor
        /// cannot use them yet.
        /// </summary>
        public static IDownloadManager CreateMediaStoreDownloadManager(IServiceProvider parentProvider, string binaryDirPath, int maxProcessingItems, int maxWaitingItems)
        {
            return new LocalMediaStoreDownloadManager(parentProvider)
            {
                BinaryDirPath = binaryDirPath,
                MaximumProcessingItems = maxProcessingItems,
                MaximumWaitingItems = maxWaitingItems
            };
        }

        public static IDownloadManager CreateExchangeDownloadManager(IServiceProvider parentProvider, string binaryDirPath, int maxProcessingItems, int maxWaitingItems)
        {
            return new LocalExchangeDownloadManager(parentProvider)
            {
                BinaryDirPath = binaryDirPath,
                MaximumProcessingItems = maxProcessingItems,
                MaximumWaitingItems = maxWaitingItems
            };
        }

        public static IDownloadManager CreateWorkspaceDownloadManager(IServiceProvider parentProvider, string binaryDirPath, int maxProcessingItems, int maxWaitingItems)
        {
            return new LocalWorkspaceDownloadManager(parentProvider)
                        {
                            BinaryDirPath = binaryDirPath,
                            MaximumProcessingItems = maxProcessingItems,
                            MaximumWaitingItems = maxWaitingItems
                        };
        }

        /// <summary>
        /// The dictionary is shared by reference with the host manager, so containers the start-up
        /// tasks add later are included.
        /// </summary>
        public static IDownloadManager CreateGeneralDownloadManager(IServiceProvider parentProvider, ConcurrentDictionary<ProductTypes, IServiceProvider> providers)
        {
            return new LocalGeneralDownloadManager(parentProvider) { Providers = providers };
        }
    }
}
