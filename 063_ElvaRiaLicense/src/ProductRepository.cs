using System.Collections.Generic;
using System.Linq;

namespace ElvaRia.License
{
    /// <summary>
    /// Represents the class to obtains the product licencese information by license key from database.
    /// </summary>
    public class ProductRepository
    {
        /// <summary>
        /// builders for different type of "product licences".
        /// </summary>
        private readonly IProductLicenseBuilder[] _builders = new IProductLicenseBuilder[] { 
            new ElvaRiaLibraryLicenseBuilder(), 
            new ElvaRia247Builder(), 
            new ElvaRiaOnlineBuilder(), 
            new CalnoRexBuilder(), 
            new CynoBexStoreBuilder(), 
            new ElvaRiaLibraryLicenseHdPlusBuilder(), 

            new ElvaRiaCloudStorage1TbBuilder(),
            new ElvaRiaCloudStorage50GbBuilder(),
            new ElvaRiaCloudStorage100GbBuilder(),
            new ElvaRiaSingleSignOnBuilder(),
            new ElvaRiaWorkingSpaceBuilder(),
            new ElvaRiaOnlineHdBuilder()
        };

        /// <summary>
        /// Resolves the key to a customer, which throws LicenseException when the key matches no
        /// live customer, and then collects licences from every product builder.
        /// </summary>
        public ProductLicense[] GetProductLicenses(string key)
        {
            var licences = new List<ProductLicense>();

            var rep = new CustomRepository();
            var ci = rep.GetCustomInfo(key);
            
            if (ci != null)
            {
                // Builders run in array order, so the returned licences are grouped in the order
                // of _builders; a builder that throws aborts the whole call.
                foreach (IProductLicenseBuilder builder in this._builders)
                {
                    licences.AddRange(builder.Build(ci));
                }
            }
            return licences.ToArray();
        }
    }
}
