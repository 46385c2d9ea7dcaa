using System;
using System.Collections.Generic;
using System.Configuration;
using System.Linq;
using System.ServiceModel;
using ElvaRia.License;
using ElvaRia.License.LibraryData;
using ElvaRia.Stubs.LicenseServices;
using ElvaRia.Stubs.MediaStoreApi;
using Xunit;

namespace ElvaRia.Tests.License
{
    /// <summary>
    /// The activation download and the licence services' clients against stubs/LicenseServices and
    /// stubs/MediaStoreApi, listening where App.config's endpoints and appSettings point.
    /// </summary>
    public class ActivationDownloadTests : IDisposable
    {
        static readonly ContentLibrary[] Libraries =
        {
            new ContentLibrary { Name = "AU-CVDLPrimary", Title = "Primary", ItemCodes = new[] { "CV0001", "CV0002" } },
            new ContentLibrary { Name = "AU-4Learning", Title = "4 Learning", ItemCodes = new[] { "FL0001" } },
            new ContentLibrary { Name = "UK-CVDLPrimary", Title = "Primary UK", ItemCodes = new string[0] },
        };

        readonly LicenseServicesHost _services;

        public ActivationDownloadTests()
        {
            string product = ((System.ServiceModel.Configuration.ClientSection)ConfigurationManager.GetSection("system.serviceModel/client"))
                .Endpoints.Cast<System.ServiceModel.Configuration.ChannelEndpointElement>().First(e => e.Name == "IProductLicenseService").Address.ToString();
            _services = new LicenseServicesHost(product.Substring(0, product.Length - "ProductLicenseService".Length), Libraries);
        }

        public void Dispose()
        {
            _services.Dispose();
        }

        [Fact]
        public void GetData_IsRefusedByTheLicenceServer()
        {
            var refusal = Assert.ThrowsAny<FaultException>(() => ActivateDataDownloader.GetData("0000ABCD"));

            Assert.Equal(LicenseServicesStandIn.InvalidKeyMessage, refusal.Message);
            Assert.Equal(new[] { "GetCustomInfo 0000ABCD" }, _services.StandIn.Requests);
        }

        [Fact]
        public void SupportedLibraries_AreDownloadedWithTheirItemCodes()
        {
            string[] names = ActivateDataDownloader.GetSupportedLibraries(CountryOfficeCode.AU);
            ContentLibrary[] libraries = ActivateDataDownloader.GetContentLibraries(names.Concat(new[] { "AU-Unknown" }).ToArray());

            Assert.Equal(new[] { "AU-CVDLPrimary", "AU-4Learning" }, names);
            Assert.Equal(new[] { "CV0001", "CV0002" }, libraries[0].ItemCodes);
            Assert.Equal("4 Learning", libraries[1].Title);
            Assert.Null(libraries[2]);
        }

        [Fact]
        public void ExchangeBuilder_GetsNoLicenceFromTheRefusingExchangeService()
        {
            IProductLicenseBuilder builder = new ElvaRiaExchangeBuilder();

            Assert.Empty(builder.Build(new CustomInfo { Id = 5, SchoolName = "Alpha School", Country = CountryOfficeCode.UK }));
            Assert.Equal(new[] { "GetLicense Alpha School" }, _services.StandIn.Requests);
        }

        [Fact]
        public void MediaStoreLibrary_ListsTheStoresItemCodes()
        {
            string prefix = ConfigurationManager.AppSettings["mediastoreApiUrl"];
            var catalogue = new Dictionary<string, string[]> { { "UK-MediaStore", new[] { "MS0001", "MS0002" } } };
            using (new MediaStoreApiServer(prefix, catalogue))
            {
                ContentLibrary library = new ContentRepository(new CentralDataService(), new MediastoreDataFactory()).GetContentLibrary("UK-MediaStore");

                Assert.Equal(new object[] { "UK-MediaStore", "MS0001,MS0002" }, new object[] { library.Name, string.Join(",", library.ItemCodes) });
                Assert.Empty(new MediastoreDataFactory().GetMediastoreDataService("NZ-MediaStore").GetItemCodes());
            }
        }
    }
}
