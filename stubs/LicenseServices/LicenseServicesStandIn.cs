// Stands in for the ElvaRia licence server (the WCF services IProductLicenseService and
// IContentRepositoryService that ElvaRia.License's ActivateDataDownloader calls) and for a country's
// Exchange licence service (IExchangeLicenseService, called by ElvaRiaExchangeBuilder).
// As a licence server it refuses every key and every licence request: GetCustomInfo and both
// GetLicenses fault as for an invalid key, and GetLicense(schoolName) has no licence (null).
// GetContentLibraryNames and GetContentLibrary answer from the library data it is given.
using System;
using System.Collections.Generic;
using System.Linq;
using System.ServiceModel;
using System.Threading;
using ElvaRia.License;

namespace ElvaRia.Stubs.LicenseServices
{
    // Mono's WCF passes a FaultException's reason on to the client only with IncludeExceptionDetailInFaults.
    [ServiceBehavior(InstanceContextMode = InstanceContextMode.Single, ConcurrencyMode = ConcurrencyMode.Multiple, IncludeExceptionDetailInFaults = true)]
    public class LicenseServicesStandIn : IProductLicenseService, IContentRepositoryService, IExchangeLicenseService
    {
        public const string InvalidKeyMessage = "This is not a valid key.";

        private readonly List<ContentLibrary> _libraries;

        public LicenseServicesStandIn(IEnumerable<ContentLibrary> libraries)
        {
            _libraries = new List<ContentLibrary>(libraries ?? new ContentLibrary[0]);
        }

        /// <summary>The requests received, one line each ("GetCustomInfo 1234ABCD").</summary>
        public List<string> Requests { get; } = new List<string>();

        private void Log(string request)
        {
            lock (Requests)
                Requests.Add(request);
        }

        private static FaultException Refusal()
        {
            return new FaultException(InvalidKeyMessage);
        }

        public CustomInfo GetCustomInfo(string key)
        {
            Log("GetCustomInfo " + key);
            throw Refusal();
        }

        ProductLicense[] IProductLicenseService.GetLicenses(string key)
        {
            Log("GetProductLicenses " + key);
            throw Refusal();
        }

        ContentLicense[] IContentRepositoryService.GetLicenses(string key)
        {
            Log("GetContentLicenses " + key);
            throw Refusal();
        }

        public string[] GetContentLibraryNames(CountryOfficeCode country)
        {
            Log("GetContentLibraryNames " + country);
            string prefix = country + "-";
            return _libraries.Where(l => l.Name != null && l.Name.StartsWith(prefix, StringComparison.Ordinal)).Select(l => l.Name).ToArray();
        }

        public ContentLibrary GetContentLibrary(string name)
        {
            Log("GetContentLibrary " + name);
            return _libraries.FirstOrDefault(l => l.Name == name);
        }

        public ProductLicense GetLicense(string schoolName)
        {
            Log("GetLicense " + schoolName);
            return null;
        }
    }

    /// <summary>
    /// Hosts the stand-in on basicHttpBinding at baseAddress + "ProductLicenseService",
    /// "ContentRepositoryService" and "ExchangeLicenseService".
    /// </summary>
    public sealed class LicenseServicesHost : IDisposable
    {
        private readonly ServiceHost _host;

        public LicenseServicesHost(string baseAddress, IEnumerable<ContentLibrary> libraries)
        {
            BaseAddress = baseAddress.EndsWith("/") ? baseAddress : baseAddress + "/";
            StandIn = new LicenseServicesStandIn(libraries);
            _host = new ServiceHost(StandIn, new Uri(BaseAddress));
            _host.AddServiceEndpoint(typeof(IProductLicenseService), new BasicHttpBinding(), "ProductLicenseService");
            _host.AddServiceEndpoint(typeof(IContentRepositoryService), new BasicHttpBinding(), "ContentRepositoryService");
            _host.AddServiceEndpoint(typeof(IExchangeLicenseService), new BasicHttpBinding(), "ExchangeLicenseService");
            OnOwnThread(_host.Open);
        }

        /// <summary>
        /// Mono's ServiceHost.Open leaves an ambient transaction on the calling thread (Transaction.Current
        /// then throws "already complete" once the host is closed, e.g. in MySql.Data's Open); opening and
        /// closing on a thread of their own keeps the caller's thread clean.
        /// </summary>
        private static void OnOwnThread(Action action)
        {
            Exception error = null;
            var thread = new Thread(() => { try { action(); } catch (Exception ex) { error = ex; } });
            thread.Start();
            thread.Join();
            if (error != null)
                throw error;
        }

        public string BaseAddress { get; }

        public LicenseServicesStandIn StandIn { get; }

        public string ProductLicenseServiceAddress => BaseAddress + "ProductLicenseService";

        public string ContentRepositoryServiceAddress => BaseAddress + "ContentRepositoryService";

        public string ExchangeLicenseServiceAddress => BaseAddress + "ExchangeLicenseService";

        public void Dispose()
        {
            try
            {
                OnOwnThread(() => _host.Close(TimeSpan.FromSeconds(5)));
            }
            catch (Exception)
            {
                OnOwnThread(_host.Abort);
            }
        }
    }
}
