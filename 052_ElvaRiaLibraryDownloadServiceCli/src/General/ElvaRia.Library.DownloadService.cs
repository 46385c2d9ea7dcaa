namespace ElvaRia.Library.DownloadService.Client.General {
    
    
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    public partial class DownloadServiceClient : System.ServiceModel.ClientBase<ElvaRia.Library.DownloadService.Client.General.IDownloadService>, ElvaRia.Library.DownloadService.Client.General.IDownloadService {
        
        public DownloadServiceClient() {
        }
        
        public DownloadServiceClient(string endpointConfigurationName) : 
                base(endpointConfigurationName) {
        }
        
        public DownloadServiceClient(string endpointConfigurationName, string remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public DownloadServiceClient(string endpointConfigurationName, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(endpointConfigurationName, remoteAddress) {
        }
        
        public DownloadServiceClient(System.ServiceModel.Channels.Binding binding, System.ServiceModel.EndpointAddress remoteAddress) : 
                base(binding, remoteAddress) {
        }
        
        public ElvaRia.Library.DownloadService.RecordContent GetRecordDetails(ElvaRia.Library.DownloadService.RecordContent record) {
            return base.Channel.GetRecordDetails(record);
        }
        
        public ElvaRia.Library.DownloadService.RecordContent[] GetNewRecords() {
            return base.Channel.GetNewRecords();
        }
        
        public void DownloadRecord(ElvaRia.Library.DownloadService.RecordContent record) {
            base.Channel.DownloadRecord(record);
        }
        
        public bool CancelRecordDownload(ElvaRia.Library.DownloadService.RecordContent record) {
            return base.Channel.CancelRecordDownload(record);
        }
        
        public void ExcludeRecord(ElvaRia.Library.DownloadService.RecordContent record) {
            base.Channel.ExcludeRecord(record);
        }
        
        public ElvaRia.Library.DownloadService.ProcessProgress GetRecordProgress(ElvaRia.Library.DownloadService.RecordContent record) {
            return base.Channel.GetRecordProgress(record);
        }
        
        public System.IO.Stream GetRemoteResource(System.Uri resourceUri) {
            return base.Channel.GetRemoteResource(resourceUri);
        }
        
        public void TriggerLibraryLicensedRecordUpdate() {
            base.Channel.TriggerLibraryLicensedRecordUpdate();
        }
        
        public void TriggerLibraryUnlicensedRecordUpdate() {
            base.Channel.TriggerLibraryUnlicensedRecordUpdate();
        }

        public void UpdateRecord(string assetId, ProductTypes productType)
        {
            base.Channel.UpdateRecord(assetId, productType);
        }

        public bool UpdateTransactionQueue()
        {
            return base.Channel.UpdateTransactionQueue();
        }

        public bool DeleteRecord(RecordContent record)
        {
            return base.Channel.DeleteRecord(record);
        }

        public RecordStatus GetRecordStatus(RecordContent record)
        {
            return base.Channel.GetRecordStatus(record);
        }

        public void AcknowledgeRecordDownloadStatus(RecordContent record)
        {
            base.Channel.AcknowledgeRecordDownloadStatus(record);
        }
    }
}
