using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.IO;
using System.Linq;
using System.Xml.Serialization;
using ElvaRia.Upload.Components;

namespace ElvaRia.Library.DownloadService.Host.Controllers
{
    /// <summary>
    /// Records the user excluded from a product's Push-To list: one XML file per record
    /// (&lt;RemoteId&gt;.xml) under BinaryDirPath\Cache\PushTo\&lt;product&gt;\Excluded. The
    /// product's transaction manager reads them back and tells the online service.
    /// </summary>
    internal abstract class LocalExcludedRecordManager : IDisposable, IServiceProvider, IExcludedRecordManager
    {
        private bool disposed;
        private readonly ServiceContainer services;
        private readonly string _productFolderName;
        private readonly XmlSerializer _serializer = new XmlSerializer(typeof(RecordContent));

        public string BinaryDirPath { get; set; }

        protected LocalExcludedRecordManager(IServiceProvider parentProvider, string productFolderName)
        {
            services = new ServiceContainer(parentProvider);
            _productFolderName = productFolderName;
        }

        object IServiceProvider.GetService(Type serviceType)
        {
            return services == null ? null : services.GetService(serviceType);
        }

        private string ExclusionDirPath
        {
            get { return Path.Combine(BinaryDirPath, "Cache", "PushTo", _productFolderName, "Excluded"); }
        }

        void IExcludedRecordManager.ExcludeRecord(RecordContent record)
        {
            if (record == null || string.IsNullOrWhiteSpace(record.RemoteId))
                return;
            try
            {
                Directory.CreateDirectory(ExclusionDirPath);
                _serializer.SaveContent<RecordContent>(record, Path.Combine(ExclusionDirPath, record.RemoteId + ".xml"));
            }
            catch (Exception ex)
            {
                this.GetService<IWriter>().Write(ex, string.Format("Failed to exclude the Push-To record {0}.", record.RemoteId), "{6A0E3B52-3C55-4F0B-9C1E-5B2F3E0D7A41}");
            }
        }

        /// <summary>
        /// The remote ids of the excluded records; a file that cannot be read is logged and skipped.
        /// </summary>
        IEnumerable<string> IExcludedRecordManager.GetExclusionRecords()
        {
            var ids = new List<string>();
            if (!Directory.Exists(ExclusionDirPath))
                return ids;
            foreach (var file in Directory.GetFiles(ExclusionDirPath, "*.xml").OrderBy(f => f, StringComparer.OrdinalIgnoreCase))
            {
                try
                {
                    var record = _serializer.LoadContent<RecordContent>(file);
                    if (record != null && !string.IsNullOrWhiteSpace(record.RemoteId))
                        ids.Add(record.RemoteId);
                }
                catch (Exception ex)
                {
                    this.GetService<IWriter>().Write(ex, string.Format("Failed to read the excluded Push-To record {0}.", file), "{0D8C5A77-1F6B-4E2A-8B3D-9C4E6F1A2B58}");
                }
            }
            return ids;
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

    internal class LocalMediaStoreExcludedRecordManager : LocalExcludedRecordManager
    {
        public LocalMediaStoreExcludedRecordManager(IServiceProvider parentProvider) : base(parentProvider, "MediaStore") { }
    }

    internal class LocalExchangeExcludedRecordManager : LocalExcludedRecordManager
    {
        public LocalExchangeExcludedRecordManager(IServiceProvider parentProvider) : base(parentProvider, "Exchange") { }
    }

    internal class LocalWorkspaceExcludedRecordManager : LocalExcludedRecordManager
    {
        public LocalWorkspaceExcludedRecordManager(IServiceProvider parentProvider) : base(parentProvider, "Workspace") { }
    }
}
