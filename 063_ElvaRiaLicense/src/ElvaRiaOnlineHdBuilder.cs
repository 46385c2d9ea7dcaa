/*
 * Runs one parameterised licence query for the customer and maps the single row it can return into
 * an encrypted ProductLicense. The licence type and product name come from the two fields below,
 * so the query and mapping stay generic. Only undeleted customers and licences are considered, and
 * the expiry cutoff is today's date. Rows are sorted so the longest-running licence comes first.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using System.Data;

namespace ElvaRia.License
{
    /// <summary>
    /// Builds the "ElvaRiaOnlineHd" licence from the current child licence of type 21 that expires
    /// last; returns an empty array if none.
    /// </summary>
    internal class ElvaRiaOnlineHdBuilder : IProductLicenseBuilder
    {
        /// <summary>
        /// Substituted as {0} in the query; changing it switches which licence type is read.
        /// </summary>
        private int licenceTypeId = 21;
        /// <summary>
        /// Copied into Product for every licence returned.
        /// </summary>
        private string productName = "ElvaRiaOnlineHd";

        public ProductLicense[] Build(CustomInfo ci)
        {
            DbAccess.Factory = new WSDbAcessFactory();

            using (WSDbAccess access = (DbAccess.Factory.Create() as WSDbAccess))
            {
                // Formatted as year-month-day without padding and used as the inclusive expiry
                // cutoff, so any row returned is current and IsLicensed is always true.
                DateTime today = DateTime.Now;
                string todayAsString = today.ToString("yyyy-M-d");
                List<ProductLicense> products = new List<ProductLicense>();

                // parent_id <> 0 limits the search to child licences, and LIMIT 1 yields at most
                // one row.
                access.Sql = string.Format(@"SELECT C.customer_id, L.expire_date, L.lic_key, C.office_id, L.type, L.name 
                    FROM cv_customer C 
                    JOIN cv_license L ON L.customer_id = C.customer_id 
                    WHERE C.deleted = '0' 
                    AND L.deleted = '0' 
                    AND L.lic_type_id = {0} 
                    AND L.parent_id <> 0 
                    AND L.expire_date >= '{1}' 
                    AND C.customer_id = '{2}' 
                    ORDER BY L.expire_date DESC 
                    LIMIT 1", licenceTypeId, todayAsString, ci.Id);

                using (IDataReader result = access.Query())
                {
                    while (true == result.Read())
                    {
                        ProductLicense product = new ProductLicense();
                        product.CustomerId = result.GetValueOrDefault<int>("customer_id", 0);
                        product.Product = productName;

                        XElement licence = new XElement("licence",
                            new XAttribute("licence_name", result.GetValueOrDefault<string>("name", "")),
                            new XAttribute("licence_key", result.GetValueOrDefault<string>("lic_key", "")));

                        // The encrypted text is the licence element with licence_name and
                        // licence_key attributes; each is an empty string if its column is
                        // missing.
                        product.License = Encryption.Encrypt(licence.ToString());

                        product.IsLicensed = true;

                        // A missing type defaults to Trial, so such a row is reported as a trial;
                        // any other exact value gives IsTrial false.
                        string licenceType = result.GetValueOrDefault<string>("type", "Trial");
                        if (licenceType == "Trial")
                        {
                            product.IsTrial = true;
                        }
                        else
                        {
                            product.IsTrial = false;
                        }

                        // expire_date falls back to MaxValue when absent.
                        product.ExpireDate = result.GetValueOrDefault<DateTime>("expire_date", DateTime.MaxValue);

                        products.Add(product);
                    }

                    result.Close();
                }

                return products.ToArray();
            }
        }
    }
}
