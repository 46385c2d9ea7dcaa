/*
 * Fetches a customer's exchange licence from a country-specific service whose URL comes from the
 * appSettings key exchangeUrl. followed by the country, for example exchangeUrl.UK. A missing URL
 * or a null service result yields an empty array.
 */
using System;
using System.Configuration;

namespace ElvaRia.License
{
    public class ElvaRiaExchangeBuilder : IProductLicenseBuilder
    {
        public ProductLicense[] Build(CustomInfo ci)
        {
            string exchangeUrl = ConfigurationManager.AppSettings["exchangeUrl."+ci.Country];
            if (!String.IsNullOrEmpty(exchangeUrl))
            {
                IExchangeLicenseService service = ExchangeLicenseServiceClient.Create(exchangeUrl);
                ProductLicense result = service.GetLicense(ci.SchoolName);
                if (result != null)
                {
                    result.CustomerId = ci.Id;
                    return new ProductLicense[]{result};
                }
            }
            return new ProductLicense[0];
        }


    }
}
