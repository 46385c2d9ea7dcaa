/*
 * Declares the WCF service contracts that the Local services implement, and builds each service's
 * endpoint address from a host URI. GetNextSyncFile, GetLibraryData and GetLibraryCacheData
 * declare a string fault, which matches the FaultException<string> their implementations raise.
 * IFileDistributionService is the only duplex contract.
 */
using System.IO;
using System.ServiceModel;

using ElvaRia.Upload.Accelerate.DataContracts;

namespace ElvaRia.Upload.Accelerate.Services
{
    /// <summary>
    /// Where each COSA service listens (026's hosts) and is called (054's clients): the host address
    /// with the service's path, on a port of its own, the host port minus the service's place in
    /// Paths (9063 down to 9058: 9064 is 010's download host); each host has a ServiceHost, so a
    /// TCP listener, of its own.
    /// </summary>
    public static class ServiceAddresses
    {
        /// <summary>
        /// The order of this array sets each service's port offset, so inserting or reordering
        /// entries moves every later service to a different port. Each entry ends in a slash so it
        /// resolves as a folder under the host path.
        /// </summary>
        static readonly string[] Paths = { "AcceleratorService/", "AcceleratorSettingService/", "AcceleratorSyncReportService/",
            "LibrarySyncDataNotificationService/", "LibrarySyncFileDistributionService/", "LibraryFileDataService/" };

        public static System.Uri Get(System.Uri hostUri, string servicePath)
        {
            // For example, host port 9063 with "LibrarySyncDataNotificationService/" (index 3)
            // gives port 9060. IndexOf needs an exact, case-sensitive match including the slash; a
            // path not in Paths gives -1, so the port becomes the host port plus one. The path is
            // resolved relative to the host URI, so a host path ending in a slash keeps its last
            // segment and one without a slash loses it.
            return new System.Uri(new System.UriBuilder(hostUri) { Port = hostUri.Port - System.Array.IndexOf(Paths, servicePath) }.Uri, servicePath);
        }
    }

    [ServiceContract]
    public interface IAcceleratorService
    {
        [OperationContract]
        [FaultContract(typeof(string))]
        LibraryOnlineFileInfo GetNextSyncFile();

        [OperationContract]
        Stream GetDataStream(System.Guid checksum);

        [OperationContract]
        bool IsRepositoryAnalyzed();

        [OperationContract]
        RemoteFileSearchProgress GetFileSearchProgress();

        [OperationContract]
        LibraryVideoChapterInfo[] GetChapters();

        [OperationContract]
        System.Guid GetDataStamp();
    }

    [ServiceContract]
    public interface IAcceleratorSettingService
    {
        [OperationContract]
        bool IsSimpleSettingEnabled();

        [OperationContract]
        bool IsVideoUploadEnabled();
    }

    [ServiceContract]
    public interface IAcceleratorSyncReportService
    {
        [OperationContract]
        void SaveReport(SyncReport report);

        [OperationContract]
        System.Collections.Generic.List<SyncReport> GetReports(
            int recordId);

        [OperationContract]
        int GetNumberOfCompletedRecords();

        [OperationContract]
        System.Collections.Generic.List<int>
            GetCompletedRecords();
    }

    [ServiceContract]
    public interface IFileDataService
    {
        [OperationContract]
        LibraryDataMessageContract GetLibraryDataInfo(System.Guid checksum);

        [OperationContract]
        [FaultContract(typeof(string))]
        Stream GetLibraryData(System.Guid checksum);

        [OperationContract]
        LibraryDataMessageContract GetLibraryCacheDataInfo(
            System.Guid checksum, FileResolutions resolution);

        [OperationContract]
        [FaultContract(typeof(string))]
        Stream GetLibraryCacheData(
            System.Guid checksum, FileResolutions resolution);

        [OperationContract]
        void SaveLibraryCacheData(LibraryDataMessage message);

        [OperationContract]
        void CleanLibraryCacheData(System.Guid checksum);
    }

    /// <summary>
    /// A binding for this contract must support callbacks, because the service calls clients back
    /// through INotificationServiceCallback.
    /// </summary>
    [ServiceContract(
        CallbackContract = typeof(INotificationServiceCallback))]
    public interface IFileDistributionService
    {
        [OperationContract]
        void Connect();

        [OperationContract]
        System.Guid RegisterClient(System.Guid clientId);

        [OperationContract]
        void UnregisterClient(System.Guid clientId);

        [OperationContract]
        LibraryOnlineFileInfo GetNextFile(System.Guid clientId);

        [OperationContract]
        RemoteFileSearchProgress GetFileSearchProgress(System.Guid clientId);
    }
}
