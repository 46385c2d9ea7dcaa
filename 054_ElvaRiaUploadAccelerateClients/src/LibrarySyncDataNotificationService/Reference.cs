namespace ElvaRia.Upload.Accelerate.Clients.LibrarySyncDataNotificationService {
    using System;
    

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(ConfigurationName="LibrarySyncDataNotificationService.INotificationService", CallbackContract=typeof(INotificationServiceCallback))]
    internal interface INotificationService {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/INotificationService/RegisterClient", ReplyAction="http://tempuri.org/INotificationService/RegisterClientResponse")]
        System.Guid RegisterClient(System.Guid id);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/INotificationService/UnregisterClient", ReplyAction="http://tempuri.org/INotificationService/UnregisterClientResponse")]
        void UnregisterClient(System.Guid id);
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    internal interface INotificationServiceCallback {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/INotificationService/NotifyClient", ReplyAction="http://tempuri.org/INotificationService/NotifyClientResponse")]
        void NotifyClient(ElvaRia.Upload.Accelerate.DataContracts.NotificationInfo notification);
    }
}
