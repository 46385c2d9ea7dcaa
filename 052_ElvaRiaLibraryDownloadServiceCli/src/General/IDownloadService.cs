using System;
using System.ServiceModel;
using System.ComponentModel.Design;

namespace ElvaRia.Library.DownloadService.Client.General
{
	[System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
	[ServiceContractAttribute(ConfigurationName = "General.IDownloadService")]
	public interface IDownloadService
	{
		[OperationContractAttribute(Action = "http://tempuri.org/IDownloadService/GetRecordDetails", ReplyAction = "http://tempuri.org/IDownloadService/GetRecordDetailsResponse")]
		RecordContent GetRecordDetails(RecordContent record);

		[OperationContractAttribute(Action = "http://tempuri.org/IDownloadService/GetNewRecords", ReplyAction = "http://tempuri.org/IDownloadService/GetNewRecordsResponse")]
		RecordContent[] GetNewRecords();

		[OperationContractAttribute(Action = "http://tempuri.org/IDownloadService/DownloadRecord", ReplyAction = "http://tempuri.org/IDownloadService/DownloadRecordResponse")]
		void DownloadRecord(RecordContent record);

		[OperationContractAttribute(Action = "http://tempuri.org/IDownloadService/CancelRecordDownload", ReplyAction = "http://tempuri.org/IDownloadService/CancelRecordDownloadResponse")]
		bool CancelRecordDownload(RecordContent record);

		[OperationContractAttribute(Action = "http://tempuri.org/IDownloadService/ExcludeRecord", ReplyAction = "http://tempuri.org/IDownloadService/ExcludeRecordResponse")]
		void ExcludeRecord(RecordContent record);

		[OperationContractAttribute(Action = "http://tempuri.org/IDownloadService/GetRecordProgress", ReplyAction = "http://tempuri.org/IDownloadService/GetRecordProgressResponse")]
		ProcessProgress GetRecordProgress(RecordContent record);

		[OperationContractAttribute(Action = "http://tempuri.org/IDownloadService/GetRemoteResource", ReplyAction = "http://tempuri.org/IDownloadService/GetRemoteResourceResponse")]
		System.IO.Stream GetRemoteResource(Uri resourceUri);

		[OperationContractAttribute(Action = "http://tempuri.org/IDownloadService/TriggerLibraryLicensedRecordUpdate", ReplyAction = "http://tempuri.org/IDownloadService/TriggerLibraryLicensedRecordUpdateResponse")]
		void TriggerLibraryLicensedRecordUpdate();

		[OperationContractAttribute(Action = "http://tempuri.org/IDownloadService/TriggerLibraryUnlicensedRecordUpdate", ReplyAction = "http://tempuri.org/IDownloadService/TriggerLibraryUnlicensedRecordUpdateResponse")]
		void TriggerLibraryUnlicensedRecordUpdate();

		[OperationContractAttribute(Action = "http://tempuri.org/IDownloadService/UpdateRecord", ReplyAction = "http://tempuri.org/IDownloadService/UpdateRecordResponse")]
		void UpdateRecord(string assetId, ProductTypes productType);

		[OperationContractAttribute(Action = "http://tempuri.org/IDownloadService/UpdateTransactionQueue", ReplyAction = "http://tempuri.org/IDownloadService/UpdateTransactionQueueResponse")]
		bool UpdateTransactionQueue();

		[OperationContractAttribute(Action = "http://tempuri.org/IDownloadService/DeleteRecord", ReplyAction = "http://tempuri.org/IDownloadService/DeleteRecordResponse")]
		bool DeleteRecord(RecordContent record);

		[OperationContractAttribute(Action = "http://tempuri.org/IDownloadService/GetRecordStatus", ReplyAction = "http://tempuri.org/IDownloadService/GetRecordStatusResponse")]
		RecordStatus GetRecordStatus(RecordContent record);
		
		[OperationContractAttribute(Action = "http://tempuri.org/IDownloadService/AcknowledgeRecordDownloadStatus", ReplyAction = "http://tempuri.org/IDownloadService/AcknowledgeRecordDownloadStatusResponse")]
		void AcknowledgeRecordDownloadStatus(RecordContent record);
	}
}
