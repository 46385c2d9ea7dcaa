using System;
using ElvaRia.Library.Api.Client;
using ElvaRia.Stubs.Online;
using Xunit;

namespace ElvaRia.Tests.LibraryApiClient
{
    [Collection(OnlineCollection.Name)]
    public class LibraryUtilityServiceTests
    {
        private static string[] Ask(string version, string product)
        {
            var client = LibraryUtilityServiceClientFactory.CreateServiceClient(null);
            var info = client.GetLibraryUpdateInfo(version, product, LibraryUpdateInfoCountries.Australia, "ACT-1");
            var latest = client.GetLatestVersion();
            ((IDisposable)client).Dispose();
            return new[] { info.UpdateAvailable.ToString(), info.LatestVersion.ToString(), info.DownloadPageUri.ToString(), latest };
        }

        // Mono resolves app.config contract names by scanning every loaded assembly's types; with the WPF parts
        // (030, 051) loaded in the same test host that scan fails on PresentationFramework (it passed before they joined).
        [Fact]
        public void GetLibraryUpdateInfo_ComparesWithLatestVersionOfProduct()
        {
            var online = Online.Start();
            online.Data.LatestVersions[""] = "6.0";
            online.Data.LatestVersions[LibraryUpdateInfoProducts.LibraryServer] = "6.2.1";
            // The test project's App.config names this endpoint for the factory's client.
            using (var host = new LibraryUtilityHost(online, 28721))
            {
                var answer = Ask("6.1", LibraryUpdateInfoProducts.LibraryServer);
                Assert.Equal(new[] { "True", "6.2.1", online.BaseUri + "files/downloads/CVLS/AUS/6.2.1/", "6.0" }, answer);
                Assert.Equal("False", Ask("6.2.1", LibraryUpdateInfoProducts.LibraryServer)[0]);
            }
        }
    }
}
