using System.ServiceModel;

namespace ElvaRia.License
{
    /// <summary>
    /// The licence server's product side: the customer and the product licences of an activation key.
    /// </summary>
    [ServiceContract]
    public interface IProductLicenseService
    {
        [OperationContract]
        CustomInfo GetCustomInfo(string key);

        [OperationContract]
        ProductLicense[] GetLicenses(string key);
    }

    /// <summary>
    /// The licence server's content side: content licences of an activation key and the content libraries.
    /// </summary>
    [ServiceContract]
    public interface IContentRepositoryService
    {
        [OperationContract]
        ContentLicense[] GetLicenses(string key);

        [OperationContract]
        string[] GetContentLibraryNames(CountryOfficeCode country);

        [OperationContract]
        ContentLibrary GetContentLibrary(string name);
    }

    /// <summary>
    /// A country's Exchange licence service: the Exchange product licence of a school.
    /// </summary>
    [ServiceContract]
    public interface IExchangeLicenseService
    {
        [OperationContract]
        ProductLicense GetLicense(string schoolName);
    }
}
