namespace ElvaRia.Upload.Accelerate.Clients.AcceleratorService {
    using System.CodeDom.Compiler;

    [GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    internal class AcceleratorServiceClient : System.ServiceModel.ClientBase<ElvaRia.Upload.Accelerate.Services.IAcceleratorService>, ElvaRia.Upload.Accelerate.Services.IAcceleratorService {
        
        public AcceleratorServiceClient() {
        }
        
        public AcceleratorServiceClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public AcceleratorServiceClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public AcceleratorServiceClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public AcceleratorServiceClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }

        public ElvaRia.Upload.Accelerate.DataContracts.LibraryOnlineFileInfo GetNextSyncFile() {
            return base.Channel.GetNextSyncFile();
        }

        public System.IO.Stream GetDataStream(System.Guid checksum) {
            return base.Channel.GetDataStream(checksum);
        }
        
        public bool IsRepositoryAnalyzed() {
            return base.Channel.IsRepositoryAnalyzed();
        }

        public ElvaRia.Upload.Accelerate.DataContracts.RemoteFileSearchProgress GetFileSearchProgress() {
            return base.Channel.GetFileSearchProgress();
        }

        public ElvaRia.Upload.Accelerate.DataContracts.LibraryVideoChapterInfo[] GetChapters() {
            return base.Channel.GetChapters();
        }

        public System.Guid GetDataStamp() {
            return base.Channel.GetDataStamp();
        }
    }
}

namespace ElvaRia.Upload.Accelerate.Clients.AcceleratorSettingService {
    using System.CodeDom.Compiler;

    [GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    internal class AcceleratorSettingServiceClient : System.ServiceModel.ClientBase<IAcceleratorSettingService>, IAcceleratorSettingService {
        
        public AcceleratorSettingServiceClient() {
        }
        
        public AcceleratorSettingServiceClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public AcceleratorSettingServiceClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public AcceleratorSettingServiceClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public AcceleratorSettingServiceClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        public bool IsSimpleSettingEnabled() {
            return base.Channel.IsSimpleSettingEnabled();
        }

        public bool IsVideoUploadEnabled() {
            return base.Channel.IsVideoUploadEnabled();
        }
    }
}

namespace ElvaRia.Upload.Accelerate.Clients.AcceleratorSyncReportService {
    using System.CodeDom.Compiler;

    [GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    internal class AcceleratorSyncReportServiceClient : System.ServiceModel.ClientBase<IAcceleratorSyncReportService>, IAcceleratorSyncReportService {
        
        public AcceleratorSyncReportServiceClient() {
        }
        
        public AcceleratorSyncReportServiceClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public AcceleratorSyncReportServiceClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public AcceleratorSyncReportServiceClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public AcceleratorSyncReportServiceClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }

        public void SaveReport(ElvaRia.Upload.Accelerate.DataContracts.SyncReport report) {
            base.Channel.SaveReport(report);
        }

        public ElvaRia.Upload.Accelerate.DataContracts.SyncReport[] GetReports(int recordId) {
            return base.Channel.GetReports(recordId);
        }
        
        public int GetNumberOfCompletedRecords() {
            return base.Channel.GetNumberOfCompletedRecords();
        }
        
        public int[] GetCompletedRecords() {
            return base.Channel.GetCompletedRecords();
        }
    }
}

namespace ElvaRia.Upload.Accelerate.Clients.LibraryFileDataService {
    using System.CodeDom.Compiler;

    [GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    internal class FileDataServiceClient : System.ServiceModel.ClientBase<IFileDataService>, IFileDataService {
        
        public FileDataServiceClient() {
        }
        
        public FileDataServiceClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public FileDataServiceClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public FileDataServiceClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public FileDataServiceClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        public ElvaRia.Upload.Accelerate.DataContracts.LibraryDataMessageContract GetLibraryDataInfo(System.Guid checksum) {
            return base.Channel.GetLibraryDataInfo(checksum);
        }

        public System.IO.Stream GetLibraryData(System.Guid checksum) {
            return base.Channel.GetLibraryData(checksum);
        }
        
        public ElvaRia.Upload.Accelerate.DataContracts.LibraryDataMessageContract GetLibraryCacheDataInfo(System.Guid checksum, ElvaRia.Upload.Accelerate.DataContracts.FileResolutions resolution) {
            return base.Channel.GetLibraryCacheDataInfo(checksum, resolution);
        }
        
        public System.IO.Stream GetLibraryCacheData(System.Guid checksum, ElvaRia.Upload.Accelerate.DataContracts.FileResolutions resolution) {
            return base.Channel.GetLibraryCacheData(checksum, resolution);
        }
        
        [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
        ElvaRia.Upload.Accelerate.Clients.LibraryFileDataService.SaveLibraryCacheDataResponse ElvaRia.Upload.Accelerate.Clients.LibraryFileDataService.IFileDataService.SaveLibraryCacheData(ElvaRia.Upload.Accelerate.Clients.LibraryFileDataService.LibraryDataMessage request) {
            return base.Channel.SaveLibraryCacheData(request);
        }
        
        public void SaveLibraryCacheData(System.Guid Checksum, bool Encrypted, string Extension, int ID, long Length, string Resolution, System.IO.Stream DataStream) {
            ElvaRia.Upload.Accelerate.Clients.LibraryFileDataService.LibraryDataMessage inValue = new ElvaRia.Upload.Accelerate.Clients.LibraryFileDataService.LibraryDataMessage();
            inValue.Checksum = Checksum;
            inValue.Encrypted = Encrypted;
            inValue.Extension = Extension;
            inValue.ID = ID;
            inValue.Length = Length;
            inValue.Resolution = Resolution;
            inValue.DataStream = DataStream;
            ElvaRia.Upload.Accelerate.Clients.LibraryFileDataService.SaveLibraryCacheDataResponse retVal = ((ElvaRia.Upload.Accelerate.Clients.LibraryFileDataService.IFileDataService)(this)).SaveLibraryCacheData(inValue);
        }

        public void CleanLibraryCacheData(System.Guid checksum) {
            base.Channel.CleanLibraryCacheData(checksum);
        }
    }
}

namespace ElvaRia.Upload.Accelerate.Clients.LibrarySyncDataNotificationService {
    using System.CodeDom.Compiler;

    [GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    internal class NotificationServiceClient : System.ServiceModel.DuplexClientBase<INotificationService>, INotificationService {
        
        public NotificationServiceClient(System.ServiceModel.InstanceContext callbackInstance) : 
                base(callbackInstance) {
        }
        
        public NotificationServiceClient(System.ServiceModel.InstanceContext callbackInstance, string endpointConfigurationName) : 
                base(callbackInstance, endpointConfigurationName) {
        }
        
        public NotificationServiceClient(System.ServiceModel.InstanceContext callbackInstance, string endpointConfigurationName, string remoteAddress) : 
                base(callbackInstance, endpointConfigurationName, remoteAddress) {
        }
        
        public NotificationServiceClient(System.ServiceModel.InstanceContext callbackInstance, string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(callbackInstance, endpointConfigurationName, remoteAddress) {
        }
        
        public NotificationServiceClient(System.ServiceModel.InstanceContext callbackInstance, System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(callbackInstance, binding, remoteAddress) {
        }

        public System.Guid RegisterClient(System.Guid id) {
            return base.Channel.RegisterClient(id);
        }

        public void UnregisterClient(System.Guid id) {
            base.Channel.UnregisterClient(id);
        }
    }
}

namespace ElvaRia.Upload.Accelerate.Clients.LibrarySyncFileDistributionService {
    using System.CodeDom.Compiler;

    [GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    internal class FileDistributionServiceClient : System.ServiceModel.DuplexClientBase<IFileDistributionService>, IFileDistributionService {
        
        public FileDistributionServiceClient(System.ServiceModel.InstanceContext callbackInstance) : 
                base(callbackInstance) {
        }
        
        public FileDistributionServiceClient(System.ServiceModel.InstanceContext callbackInstance, string endpointConfigurationName) : 
                base(callbackInstance, endpointConfigurationName) {
        }
        
        public FileDistributionServiceClient(System.ServiceModel.InstanceContext callbackInstance, string endpointConfigurationName, string remoteAddress) : 
                base(callbackInstance, endpointConfigurationName, remoteAddress) {
        }
        
        public FileDistributionServiceClient(System.ServiceModel.InstanceContext callbackInstance, string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(callbackInstance, endpointConfigurationName, remoteAddress) {
        }
        
        public FileDistributionServiceClient(System.ServiceModel.InstanceContext callbackInstance, System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(callbackInstance, binding, remoteAddress) {
        }

        public void Connect() {
            base.Channel.Connect();
        }

        public System.Guid RegisterClient(System.Guid clientId) {
            return base.Channel.RegisterClient(clientId);
        }

        public void UnregisterClient(System.Guid clientId) {
            base.Channel.UnregisterClient(clientId);
        }

        public ElvaRia.Upload.Accelerate.DataContracts.LibraryOnlineFileInfo GetNextFile(System.Guid clientId) {
            return base.Channel.GetNextFile(clientId);
        }

        public ElvaRia.Upload.Accelerate.DataContracts.RemoteFileSearchProgress GetFileSearchProgress(System.Guid clientId) {
            return base.Channel.GetFileSearchProgress(clientId);
        }
    }
}
