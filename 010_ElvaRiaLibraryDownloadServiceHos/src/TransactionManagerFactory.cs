/*
 * Creates one transaction manager per product type, each bound to the caller's container with the
 * customer id and check interval set by initializers. The Create*Services methods call
 * InitializeData on the result before registering it.
 */
using ElvaRia.Library.DownloadService.Host.Controllers;
using System;
using System.Collections.Concurrent;
using System.ServiceModel;
using System.Xml.Serialization;

namespace ElvaRia.Library.DownloadService.Host
{
    public static class TransactionManagerFactory
    {
        /// <summary>
        /// checkInterval arrives already multiplied by 1000 from the settings value.
        /// </summary>
        public static ITransactionManager CreateMediaStoreTransactionManager(IServiceProvider parentProvider, Guid customerId, int checkInterval)
        {
            return new MediaStoreTransactionManager(parentProvider) { CheckInterval = checkInterval, CustomerId = customerId };
        }

        public static ITransactionManager CreateExchangeTransactionManager(IServiceProvider parentProvider, Guid customerId, int checkInterval)
        {
            return new ExchangeTransactionManager(parentProvider) { CheckInterval = checkInterval, CustomerId = customerId };
        }

        public static ITransactionManager CreateWorkspaceTransactionManager(IServiceProvider parentProvider, Guid customerId, int checkInterval)
        {
            return new WorkspaceTransactionManager(parentProvider) { CheckInterval = checkInterval, CustomerId = customerId };
        }
    }
}
