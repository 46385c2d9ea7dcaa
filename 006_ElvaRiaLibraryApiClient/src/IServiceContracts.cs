using System.IO;
using System.ServiceModel;

namespace ElvaRia.Library.Api.Client
{
    [ServiceContract]
    public interface ILibraryUtilityService
    {
        [OperationContract]
        string GetApiVersion();

        [OperationContract]
        string GetLatestVersion();

        [OperationContract]
        LibraryUpdateInfo GetLibraryUpdateInfo(string version, string product, string country, string activationCode);
    }

    [ServiceContract]
    public interface IMediaStoreService
    {
        [OperationContract]
        string GetApiVersion();

        [OperationContract]
        MediaStoreCustomerInfo GetCustomerInfo(string activationCode);

        [OperationContract]
        Stream GetCdvlDataStream(string assetId);

        [OperationContract]
        long GetDataContentSize(string assetId);
    }
}
