namespace ElvaRia.Upload.Accelerate.Clients.LibrarySyncFileDistributionService {
    using System;
    

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(ConfigurationName="LibrarySyncFileDistributionService.IFileDistributionService", CallbackContract=typeof(IFileDistributionServiceCallback))]
    internal interface IFileDistributionService {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IFileDistributionService/Connect", ReplyAction="http://tempuri.org/IFileDistributionService/ConnectResponse")]
        void Connect();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IFileDistributionService/RegisterClient", ReplyAction="http://tempuri.org/IFileDistributionService/RegisterClientResponse")]
        System.Guid RegisterClient(System.Guid clientId);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IFileDistributionService/UnregisterClient", ReplyAction="http://tempuri.org/IFileDistributionService/UnregisterClientResponse")]
        void UnregisterClient(System.Guid clientId);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IFileDistributionService/GetNextFile", ReplyAction="http://tempuri.org/IFileDistributionService/GetNextFileResponse")]
        ElvaRia.Upload.Accelerate.DataContracts.LibraryOnlineFileInfo GetNextFile(System.Guid clientId);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IFileDistributionService/GetFileSearchProgress", ReplyAction="http://tempuri.org/IFileDistributionService/GetFileSearchProgressResponse")]
        ElvaRia.Upload.Accelerate.DataContracts.RemoteFileSearchProgress GetFileSearchProgress(System.Guid clientId);
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    internal interface IFileDistributionServiceCallback {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IFileDistributionService/NotifyClient", ReplyAction="http://tempuri.org/IFileDistributionService/NotifyClientResponse")]
        void NotifyClient(ElvaRia.Upload.Accelerate.DataContracts.NotificationInfo notification);
    }
}
