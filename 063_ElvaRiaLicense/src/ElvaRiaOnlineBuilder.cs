/*
 * Builds the licence for the online product. Each customer gets a single licence, marked licensed,
 * not trial and never expiring, with its licence string taken from a remote admin service.
 */
using System;
using System.Data.SqlClient;
using ElvaRia.Upload.Components.au.com.elvaria.home;

namespace ElvaRia.License
{
    public class ElvaRiaOnlineBuilder : IProductLicenseBuilder
    {
        public ProductLicense[] Build(CustomInfo ci)
        {
            // Uses the customer's Id, which is not part of the serialized customer data.
            return new[] { GetOnlineLicense(ci.Id) };
        }

        public static ProductLicense GetOnlineLicense(int crmId)
        {
            string license = null;
            // Any failure in the service call is swallowed, leaving license null while the
            // returned licence still reports IsLicensed as true.
            try           
            {
                var homeAdmin = new wsAdmin();
                var hoLicense = homeAdmin.GetCustomerLicenceForCentral("CENTRAL_ACCESS_KEY", crmId);
                if (hoLicense != null && hoLicense.AdminUser != null)
                {
                    // The admin user name and password are joined with a hyphen and passed to
                    // Encryption.Encrypt; with no admin user, the licence string stays null.
                    license = Encryption.Encrypt(hoLicense.AdminUser.Username + "-" + hoLicense.AdminUser.Password);
                }
            }
            catch
            {
            }

            return new ProductLicense
            {
                CustomerId = crmId,
                Product = "Online",
                IsLicensed = true,
                License = license,
                IsTrial = false,
                ExpireDate = DateTime.MaxValue
            };
        }

    }
}
