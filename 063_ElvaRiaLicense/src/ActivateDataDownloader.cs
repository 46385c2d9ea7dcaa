/*
 * Assembles licence data for a customer key by calling remote services. GetData takes customer
 * info and product licences from the product licence service, then content licences from the
 * content repository service, and leaves ContentLibraries and Options at their defaults. The other
 * two methods list the library names for a country and fetch each named library. Each call opens a
 * client through ClientFactory inside a using block, so the client is released when the block
 * exits.
 */
using System.Collections.Generic;
using System.Linq;
using ElvaRia.ServiceModel;

namespace ElvaRia.License
{
    public static class ActivateDataDownloader    
    {
        public static ActivateData GetData(string key)
        {
            ActivateData data = new ActivateData();
            using (var svcRef = ClientFactory.Create<IProductLicenseService>())
            {
                data.CustomInfo = svcRef.Client.GetCustomInfo(key);
                data.ProductLicenses = svcRef.Client.GetLicenses(key);

            }

            using (var svcRef = ClientFactory.Create<IContentRepositoryService>())
            {
                data.ContentLicenses = svcRef.Client.GetLicenses(key);
            }

            return data;
        }

        public static string[] GetSupportedLibraries(CountryOfficeCode country)
        {
            using (var svcRef = ClientFactory.Create<IContentRepositoryService>())
            {
                return svcRef.Client.GetContentLibraryNames(country);
            }
        }

        public static ContentLibrary[] GetContentLibraries(string[] libraryNames)
        {
            var list = new List<ContentLibrary>();
            using (var svcRef = ClientFactory.Create<IContentRepositoryService>())
            {
                // One client serves every name, and the results keep the order of libraryNames.
                foreach (var name in libraryNames)
                {
                    list.Add(svcRef.Client.GetContentLibrary(name));
                }
            }
            return list.ToArray();
        }
    }
}
