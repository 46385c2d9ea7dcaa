/*
 * Builds the licence for the 1 TB cloud storage product. One query picks the customer's unexpired,
 * non-deleted licence of type 25 that has a parent, taking the one with the latest expiry. The
 * row's name and key become attributes of a licence XML element, whose text is encrypted with
 * Encryption.Encrypt and stored as ProductLicense.License. LIMIT 1 keeps the result to zero or one
 * licence.
 */
using System;
using System.Collections.Generic;
using System.Xml.Linq;


namespace ElvaRia.License
{
    class ElvaRiaCloudStorage1TbBuilder : IProductLicenseBuilder
    {
        /// <summary>
        /// Goes into placeholder {0} of the query; the date fills {1} and the customer id {2},
        /// unlike the ContentLicenseBuilderSqls templates.
        /// </summary>
        int licenceTypeId = 25;
        string productName = "ElvaRiaCloudStorage1TB";

        public ProductLicense[] Build(CustomInfo ci)
        {
            DbAccess.Factory = new WSDbAcessFactory();
            using (var db = (WSDbAccess)DbAccess.Factory.Create())
            {
                var today = DateTime.Now.ToString("yyyy-M-d");
                var list = new List<ProductLicense>();
                db.Sql = string.Format(@"SELECT C.customer_id, L.expire_date, L.lic_key, C.office_id, L.type, L.name 
                    FROM cv_customer C 
                    JOIN cv_license L ON L.customer_id = C.customer_id 
                    WHERE C.deleted = '0' 
                    AND L.deleted = '0' 
                    AND L.lic_type_id = {0} 
                    AND L.parent_id <> 0 
                    AND L.expire_date >= '{1}' 
                    AND C.customer_id = '{2}' 
                    ORDER BY L.expire_date DESC 
                    LIMIT 1", licenceTypeId, today, ci.Id);

                using (var result = db.Query())
                {
                    var count = 0;
                    while (result.Read())
                    {
                        count++;
                        var licence = new ProductLicense();
                        licence.CustomerId = result.GetValueOrDefault<int>("customer_id");
                        licence.Product = productName;
                        // XAttribute escapes special characters such as quotes and ampersands on
                        // output, so any name or key still yields well-formed XML for encryption.
                        var licenseElement = new XElement("licence",
                            new XAttribute("licence_name", result.GetValueOrDefault<string>("name", "")),
                            new XAttribute("licence_key", result.GetValueOrDefault<string>("lic_key", ""))
                            );
                        licence.License = Encryption.Encrypt(licenseElement.ToString());
                        // Set without a date check, because rows expiring before today never reach
                        // this loop.
                        licence.IsLicensed = true;
                        var licenceType = result.GetValueOrDefault<string>("type", "Trial");
                        if ("Trial" == licenceType)
                        {
                            licence.IsTrial = true;
                        }
                        else
                        {
                            licence.IsTrial = false;
                        }

                        licence.ExpireDate = result.GetValueOrDefault<DateTime>("expire_date", DateTime.MaxValue);
                        list.Add(licence);
                    }

                    result.Close();
                    return list.ToArray();
                }

            }

        }
    }
}
