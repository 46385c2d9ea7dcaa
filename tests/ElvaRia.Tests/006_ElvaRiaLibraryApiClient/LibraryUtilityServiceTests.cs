using System;
using System.IO;
using ElvaRia.Library.Api.Client;
using ElvaRia.Stubs.Online;
using Xunit;

namespace ElvaRia.Tests.LibraryApiClient
{
    [Collection(OnlineCollection.Name)]
    public class LibraryUtilityServiceTests
    {
        /// <summary>Runs the factory's client in an AppDomain whose app.config names the stand-in's endpoint.</summary>
        public class Caller : MarshalByRefObject
        {
            public string[] Ask(string version, string product)
            {
                var client = LibraryUtilityServiceClientFactory.CreateServiceClient(null);
                var info = client.GetLibraryUpdateInfo(version, product, LibraryUpdateInfoCountries.Australia, "ACT-1");
                var latest = client.GetLatestVersion();
                ((IDisposable)client).Dispose();
                return new[] { info.UpdateAvailable.ToString(), info.LatestVersion.ToString(), info.DownloadPageUri.ToString(), latest };
            }
        }

        [Fact]
        public void GetLibraryUpdateInfo_ComparesWithLatestVersionOfProduct()
        {
            var online = Online.Start();
            online.Data.LatestVersions[""] = "6.0";
            online.Data.LatestVersions[LibraryUpdateInfoProducts.LibraryServer] = "6.2.1";
            var config = Path.Combine(Path.GetTempPath(), "elvaria-lus-" + Guid.NewGuid().ToString("N") + ".config");
            using (var host = new LibraryUtilityHost(online, OnlineStandIn.FreePort()))
            {
                File.WriteAllText(config, "<configuration><system.serviceModel><client><endpoint address=\"" + host.Address
                    + "\" binding=\"basicHttpBinding\" contract=\"ElvaRia.Library.Api.Client.ILibraryUtilityService\" /></client></system.serviceModel></configuration>");
                var domain = AppDomain.CreateDomain("lus", null, new AppDomainSetup
                {
                    ApplicationBase = Path.GetDirectoryName(typeof(Caller).Assembly.Location),
                    ConfigurationFile = config
                });
                try
                {
                    var caller = (Caller)domain.CreateInstanceAndUnwrap(typeof(Caller).Assembly.FullName, typeof(Caller).FullName);
                    var answer = caller.Ask("6.1", LibraryUpdateInfoProducts.LibraryServer);
                    Assert.Equal(new[] { "True", "6.2.1", online.BaseUri + "files/downloads/CVLS/AUS/6.2.1/", "6.0" }, answer);
                    Assert.Equal("False", caller.Ask("6.2.1", LibraryUpdateInfoProducts.LibraryServer)[0]);
                }
                finally
                {
                    AppDomain.Unload(domain);
                    File.Delete(config);
                }
            }
        }
    }
}
