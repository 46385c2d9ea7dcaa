namespace ElvaRia.Upload.Accelerate.Clients.AcceleratorSettingService {
    using System;
    
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(ConfigurationName="AcceleratorSettingService.IAcceleratorSettingService")]
    internal interface IAcceleratorSettingService {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IAcceleratorSettingService/IsSimpleSettingEnabled", ReplyAction="http://tempuri.org/IAcceleratorSettingService/IsSimpleSettingEnabledResponse")]
        bool IsSimpleSettingEnabled();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IAcceleratorSettingService/IsVideoUploadEnabled", ReplyAction="http://tempuri.org/IAcceleratorSettingService/IsVideoUploadEnabledResponse")]
        bool IsVideoUploadEnabled();
    }
}
