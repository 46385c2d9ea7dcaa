using System;
using System.Collections.Concurrent;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.DownloadService.Host.Controllers
{
    /// <summary>
    /// Base of the general managers behind the WCF service: each record goes to the manager of its
    /// ProductType in that product's container. Providers is the host's live dictionary, so a
    /// product whose container is not (yet) built has no manager.
    /// </summary>
    internal abstract class LocalGeneralManager : IDisposable, IServiceProvider
    {
        private bool disposed;
        private readonly ServiceContainer services;

        public ConcurrentDictionary<ProductTypes, IServiceProvider> Providers { get; set; }

        protected LocalGeneralManager(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
        }

        object IServiceProvider.GetService(Type serviceType)
        {
            return services == null ? null : services.GetService(serviceType);
        }

        /// <summary>
        /// The T of the product's container, or null.
        /// </summary>
        protected T GetProductService<T>(int productType) where T : class
        {
            IServiceProvider provider;
            if (Providers == null || !Providers.TryGetValue((ProductTypes)productType, out provider))
                return null;
            return provider.GetService<T>();
        }

        /// <summary>
        /// The T of every product container built so far.
        /// </summary>
        protected IEnumerable<T> GetProductServices<T>() where T : class
        {
            if (Providers == null)
                return Enumerable.Empty<T>();
            return Providers.OrderBy(p => p.Key).Select(p => p.Value.GetService<T>()).Where(s => s != null).ToList();
        }

        public void Dispose()
        {
            if (!disposed)
            {
                services.Dispose();
                disposed = true;
            }
        }
    }

    internal class LocalGeneralRecordManager : LocalGeneralManager, IRecordManager
    {
        public LocalGeneralRecordManager(IServiceProvider parentProvider) : base(parentProvider) { }

        /// <summary>
        /// The input record when its product has no manager.
        /// </summary>
        public RecordContent GetRecordDetails(RecordContent record)
        {
            var manager = record == null ? null : GetProductService<IRecordManager>(record.ProductType);
            return manager == null ? record : manager.GetRecordDetails(record);
        }

        public IEnumerable<RecordContent> GetNewRecords()
        {
            return GetProductServices<IRecordManager>().SelectMany(manager => manager.GetNewRecords()).ToList();
        }

        public void UpdateRecord(string assetId, ProductTypes productType)
        {
            var manager = GetProductService<IRecordManager>((int)productType);
            if (manager != null)
                manager.UpdateRecord(assetId, productType);
        }

        /// <summary>
        /// Polls every product's transactions now; true when a poll was started.
        /// </summary>
        public bool UpdateNotificationQueue()
        {
            var updated = false;
            foreach (var manager in GetProductServices<IRecordManager>())
                updated |= manager.UpdateNotificationQueue();
            foreach (var transactionManager in GetProductServices<ITransactionManager>())
                updated |= transactionManager.UpdateTransaction();
            return updated;
        }

        public bool DeleteRecord(RecordContent record)
        {
            var manager = record == null ? null : GetProductService<IRecordManager>(record.ProductType);
            return manager != null && manager.DeleteRecord(record);
        }

        public RecordStatus GetRecordStatus(RecordContent record)
        {
            var manager = record == null ? null : GetProductService<IRecordManager>(record.ProductType);
            return manager == null ? null : manager.GetRecordStatus(record);
        }

        public void AcknowledgeDownloadStatus(RecordContent record)
        {
            var manager = record == null ? null : GetProductService<IRecordManager>(record.ProductType);
            if (manager != null)
                manager.AcknowledgeDownloadStatus(record);
        }
    }

    internal class LocalGeneralDownloadManager : LocalGeneralManager, IDownloadManager
    {
        public LocalGeneralDownloadManager(IServiceProvider parentProvider) : base(parentProvider) { }

        public void QueueItem(RecordContent record)
        {
            var manager = record == null ? null : GetProductService<IDownloadManager>(record.ProductType);
            if (manager != null)
                manager.QueueItem(record);
        }

        public ProcessProgress GetItemProgress(RecordContent record)
        {
            var manager = record == null ? null : GetProductService<IDownloadManager>(record.ProductType);
            return manager == null ? null : manager.GetItemProgress(record);
        }

        /// <summary>
        /// Resources (cover images) are shared by all products.
        /// </summary>
        public Stream GetRemoteResource(Uri resourceUri)
        {
            var resourceManager = this.GetService<IResourceManager>();
            return resourceManager == null ? null : resourceManager.GetResourceStream(resourceUri);
        }

        public bool CancelItem(RecordContent record)
        {
            var manager = record == null ? null : GetProductService<IDownloadManager>(record.ProductType);
            return manager != null && manager.CancelItem(record);
        }
    }

    internal class LocalGeneralExcludedRecordManager : LocalGeneralManager, IExcludedRecordManager
    {
        public LocalGeneralExcludedRecordManager(IServiceProvider parentProvider) : base(parentProvider) { }

        public void ExcludeRecord(RecordContent record)
        {
            var manager = record == null ? null : GetProductService<IExcludedRecordManager>(record.ProductType);
            if (manager != null)
                manager.ExcludeRecord(record);
        }

        public IEnumerable<string> GetExclusionRecords()
        {
            return GetProductServices<IExcludedRecordManager>().SelectMany(manager => manager.GetExclusionRecords()).ToList();
        }
    }
}
