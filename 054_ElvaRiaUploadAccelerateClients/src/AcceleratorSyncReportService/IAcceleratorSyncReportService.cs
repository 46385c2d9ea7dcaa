namespace ElvaRia.Upload.Accelerate.Clients.AcceleratorSyncReportService {
    using System;
    
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(ConfigurationName="AcceleratorSyncReportService.IAcceleratorSyncReportService")]
    internal interface IAcceleratorSyncReportService {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IAcceleratorSyncReportService/SaveReport", ReplyAction="http://tempuri.org/IAcceleratorSyncReportService/SaveReportResponse")]
        void SaveReport(ElvaRia.Upload.Accelerate.DataContracts.SyncReport report);

        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IAcceleratorSyncReportService/GetReports", ReplyAction="http://tempuri.org/IAcceleratorSyncReportService/GetReportsResponse")]
        ElvaRia.Upload.Accelerate.DataContracts.SyncReport[] GetReports(int recordId);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IAcceleratorSyncReportService/GetNumberOfCompletedRecords", ReplyAction="http://tempuri.org/IAcceleratorSyncReportService/GetNumberOfCompletedRecordsRespon" +
            "se")]
        int GetNumberOfCompletedRecords();
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IAcceleratorSyncReportService/GetCompletedRecords", ReplyAction="http://tempuri.org/IAcceleratorSyncReportService/GetCompletedRecordsResponse")]
        int[] GetCompletedRecords();
    }
}
