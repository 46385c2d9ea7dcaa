/*
 * Builds product licences of one configured licence type for a customer. Build reads at most one
 * row: the latest-expiring, non-deleted child licence that has not yet expired. From that row it
 * forms a ProductLicense whose licence string is an encrypted XML element holding the licence name
 * and key.
 */
using System;
using System.Collections.Generic;
using System.Data;
using MySql.Data;
using MySql.Data.MySqlClient;
using System.Xml.Linq;

namespace ElvaRia.License
{
    public class NewProductLicenseBuilder : IProductLicenseBuilder
    {
        public int LicenseTypeId { get; protected set; }

        /// <summary>
        /// The type id is fixed per instance; the one instance can be reused for any number of
        /// customers.
        /// </summary>
        public NewProductLicenseBuilder(int licenseTypeId)
        {
            this.LicenseTypeId = licenseTypeId;
        }

        public ProductLicense[] Build(CustomInfo ci)
        {
            DbAccess.Factory = new WSDbAcessFactory();
            using (WSDbAccess db = (WSDbAccess)DbAccess.Factory.Create())
            {
                // Today's date, not MinValue, so licences that expired before today are excluded
                // by the query itself.
                string expireDate = DateTime.Now.ToString("yyyy-M-d");

                var licences = new List<ProductLicense>();

                // LIMIT 1 after ORDER BY expire_date DESC keeps only the licence that runs
                // longest.
                db.Sql =
                    string.Format(@"SELECT C.customer_id, L.expire_date, L.lic_key, C.office_id, L.type, L.name
                                    FROM cv_customer C
                                    JOIN cv_license L ON L.customer_id = C.customer_id
                                    WHERE C.deleted = '0'
                                        AND L.deleted = '0'
                                        AND L.lic_type_id = {2}
                                        AND L.parent_id <> 0
                                        AND L.expire_date >= '{0}'
                                        AND C.customer_id = '{1}'
                                    ORDER BY L.expire_date DESC
                                    LIMIT 1", expireDate, ci.Id, this.LicenseTypeId);

                using (IDataReader result = db.Query())
                {
                    while (result.Read())
                    {
                        ProductLicense pl = new ProductLicense();
                        pl.CustomerId = result.GetValueOrDefault<int>("customer_id", 0);
                        pl.Product = "Library";

                        // Serialises as a single licence element with licence_name and licence_key
                        // attributes; missing columns give empty attribute values.
                        XElement el = new XElement("licence",
                            new XAttribute("licence_name", result.GetValueOrDefault<string>("name", "")),
                            new XAttribute("licence_key", result.GetValueOrDefault<string>("lic_key", "")));

                        pl.License = Encryption.Encrypt(el.ToString());
                        // Set unconditionally because the query has already dropped expired
                        // licences.
                        pl.IsLicensed = true;

                        // A missing type column counts as "Trial".
                        if (result.GetValueOrDefault<string>("type", "Trial") == "Trial")
                            pl.IsTrial = true;
                        else
                            pl.IsTrial = false;

                        pl.ExpireDate = result.GetValueOrDefault<DateTime>("expire_date", DateTime.MaxValue);

                        licences.Add(pl);
                    }
                    result.Close();
                }
                return licences.ToArray();
            }
        }
    }
}
