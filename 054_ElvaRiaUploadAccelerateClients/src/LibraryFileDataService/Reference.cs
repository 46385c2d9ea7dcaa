namespace ElvaRia.Upload.Accelerate.Clients.LibraryFileDataService {
    using System;
    

    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(WrapperName="LibraryDataMessage", WrapperNamespace="http://tempuri.org/", IsWrapped=true)]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    internal class LibraryDataMessage {
        
        [System.ServiceModel.MessageHeaderAttribute(Namespace="http://tempuri.org/")]
        public System.Guid Checksum;
        
        [System.ServiceModel.MessageHeaderAttribute(Namespace="http://tempuri.org/")]
        public bool Encrypted;
        
        [System.ServiceModel.MessageHeaderAttribute(Namespace="http://tempuri.org/")]
        public string Extension;
        
        [System.ServiceModel.MessageHeaderAttribute(Namespace="http://tempuri.org/")]
        public int ID;
        
        [System.ServiceModel.MessageHeaderAttribute(Namespace="http://tempuri.org/")]
        public long Length;
        
        [System.ServiceModel.MessageHeaderAttribute(Namespace="http://tempuri.org/")]
        public string Resolution;
        
        [System.ServiceModel.MessageBodyMemberAttribute(Namespace="http://tempuri.org/", Order=0)]
        public System.IO.Stream DataStream;
        
        public LibraryDataMessage() {
        }
        
        public LibraryDataMessage(System.Guid Checksum, bool Encrypted, string Extension, int ID, long Length, string Resolution, System.IO.Stream DataStream) {
            this.Checksum = Checksum;
            this.Encrypted = Encrypted;
            this.Extension = Extension;
            this.ID = ID;
            this.Length = Length;
            this.Resolution = Resolution;
            this.DataStream = DataStream;
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.EditorBrowsableAttribute(System.ComponentModel.EditorBrowsableState.Advanced)]
    [System.ServiceModel.MessageContractAttribute(IsWrapped=false)]
    internal class SaveLibraryCacheDataResponse {
        
        public SaveLibraryCacheDataResponse() {
        }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.ServiceModel", "4.0.0.0")]
    [System.ServiceModel.ServiceContractAttribute(ConfigurationName="LibraryFileDataService.IFileDataService")]
    internal interface IFileDataService {
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IFileDataService/GetLibraryDataInfo", ReplyAction="http://tempuri.org/IFileDataService/GetLibraryDataInfoResponse")]
        ElvaRia.Upload.Accelerate.DataContracts.LibraryDataMessageContract GetLibraryDataInfo(System.Guid checksum);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IFileDataService/GetLibraryData", ReplyAction="http://tempuri.org/IFileDataService/GetLibraryDataResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(string), Action="http://tempuri.org/IFileDataService/GetLibraryDataStringFault", Name="string", Namespace="http://schemas.microsoft.com/2003/10/Serialization/")]
        System.IO.Stream GetLibraryData(System.Guid checksum);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IFileDataService/GetLibraryCacheDataInfo", ReplyAction="http://tempuri.org/IFileDataService/GetLibraryCacheDataInfoResponse")]
        ElvaRia.Upload.Accelerate.DataContracts.LibraryDataMessageContract GetLibraryCacheDataInfo(System.Guid checksum, ElvaRia.Upload.Accelerate.DataContracts.FileResolutions resolution);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IFileDataService/GetLibraryCacheData", ReplyAction="http://tempuri.org/IFileDataService/GetLibraryCacheDataResponse")]
        [System.ServiceModel.FaultContractAttribute(typeof(string), Action="http://tempuri.org/IFileDataService/GetLibraryCacheDataStringFault", Name="string", Namespace="http://schemas.microsoft.com/2003/10/Serialization/")]
        System.IO.Stream GetLibraryCacheData(System.Guid checksum, ElvaRia.Upload.Accelerate.DataContracts.FileResolutions resolution);
        
        // CODEGEN: Generating message contract since the wrapper name (LibraryDataMessage) of message LibraryDataMessage does not match the default value (SaveLibraryCacheData)
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IFileDataService/SaveLibraryCacheData", ReplyAction="http://tempuri.org/IFileDataService/SaveLibraryCacheDataResponse")]
        SaveLibraryCacheDataResponse SaveLibraryCacheData(LibraryDataMessage request);
        
        [System.ServiceModel.OperationContractAttribute(Action="http://tempuri.org/IFileDataService/CleanLibraryCacheData", ReplyAction="http://tempuri.org/IFileDataService/CleanLibraryCacheDataResponse")]
        void CleanLibraryCacheData(System.Guid checksum);
    }
}
