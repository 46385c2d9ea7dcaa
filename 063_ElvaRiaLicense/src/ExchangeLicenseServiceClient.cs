/*
 * WCF client proxy for the exchange licence service; Create builds one from the default endpoint
 * configuration and replaces only its address with the given URI.
 */
using System.ServiceModel;

namespace ElvaRia.License
{
    public class ExchangeLicenseServiceClient : ClientBase<IExchangeLicenseService>, IExchangeLicenseService
    {

        #region IExchangeLicenseService Members

        public ProductLicense GetLicense(string schoolName)
        {
            return Channel.GetLicense(schoolName);
        }

        #endregion
        
        public static IExchangeLicenseService Create(string uri)
        {
            // The default constructor reads the endpoint from configuration, and the caller owns
            // the returned client and must close it.
            var c = new ExchangeLicenseServiceClient();
            c.Endpoint.Address = new EndpointAddress(uri);
            return c;
        }

    }
}
