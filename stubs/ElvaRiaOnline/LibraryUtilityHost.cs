// Stand-in for the ElvaRia library utility WCF service (ILibraryUtilityService over basicHttp):
// the API version, the latest version and the update info of a product, from OnlineData.
using System;
using System.ServiceModel;
using ElvaRia.Library.Api.Client;

namespace ElvaRia.Stubs.Online
{
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple)]
    public class LibraryUtilityService : ILibraryUtilityService
    {
        private readonly OnlineStandIn _online;

        public LibraryUtilityService(OnlineStandIn online)
        {
            _online = online;
        }

        public string GetApiVersion()
        {
            return _online.Data.ApiVersion;
        }

        public string GetLatestVersion()
        {
            return Latest("");
        }

        public LibraryUpdateInfo GetLibraryUpdateInfo(string version, string product, string country, string activationCode)
        {
            var latest = Latest(product ?? "");
            if (latest == null)
                throw new FaultException("Unknown product " + product);
            return new LibraryUpdateInfo
            {
                UpdateAvailable = new Version(latest) > new Version(version),
                LatestVersionString = latest,
                DownloadPageUrl = _online.BaseUri + "files/downloads/" + product + "/" + country + "/" + latest + "/"
            };
        }

        private string Latest(string product)
        {
            string v;
            return _online.Data.LatestVersions.TryGetValue(product, out v) ? v : null;
        }
    }

    /// <summary>Hosts LibraryUtilityService at http://127.0.0.1:port/LibraryUtilityService (basicHttp).</summary>
    public class LibraryUtilityHost : IDisposable
    {
        private readonly ServiceHost _host;

        public string Address { get; private set; }

        public LibraryUtilityHost(OnlineStandIn online, int port)
        {
            Address = "http://127.0.0.1:" + port + "/LibraryUtilityService";
            _host = new ServiceHost(new LibraryUtilityService(online));
            _host.AddServiceEndpoint(typeof(ILibraryUtilityService), new BasicHttpBinding(), Address);
            _host.Open();
        }

        public void Dispose()
        {
            try { _host.Close(); } catch { _host.Abort(); }
        }
    }
}
