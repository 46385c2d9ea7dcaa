/*
 * Builds at most one Library product licence for a customer from the licence table. It first looks
 * for an unexpired child licence of type 13. Only if none exists does it look for an unexpired
 * standalone licence of type 1 or 2 that has no parent. In both cases the latest-expiring row
 * wins; its name and key are wrapped in a small XML element and encrypted into License, and trial
 * status comes from the type column.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Xml.Linq;
using System.Data;

namespace ElvaRia.License
{
    public class ElvaRiaLibraryLicenseBuilder : IProductLicenseBuilder
    {
        public ProductLicense[] Build(CustomInfo ci)
        {
            DbAccess.Factory = new WSDbAcessFactory();

            using (WSDbAccess access = (DbAccess.Factory.Create() as WSDbAccess))
            {
                // Today's date is formatted as year-month-day with unpadded month and day and used
                // as the cutoff. Both queries select only licences whose expire_date is at or
                // after it, which is why IsLicensed is set true without further checks.
                DateTime today = DateTime.Now;
                string todayAsString = today.ToString("yyyy-M-d");
                List<ProductLicense> products = new List<ProductLicense>();

                // Sorting by expire_date descending with LIMIT 1 keeps only the longest-running
                // licence, so at most one row is read.
                access.Sql = string.Format(@"SELECT C.customer_id, L.expire_date, L.lic_key, C.office_id, L.type, L.name
                                    FROM cv_customer C
                                    JOIN cv_license L ON L.customer_id = C.customer_id
                                    WHERE C.deleted = '0'
                                        AND L.deleted = '0'
                                        AND L.lic_type_id = 13
                                        AND L.parent_id <> 0
                                        AND L.expire_date >= '{0}'
                                        AND C.customer_id = '{1}'
                                    ORDER BY L.expire_date DESC
                                    LIMIT 1", todayAsString, ci.Id);

                using (IDataReader result = access.Query())
                {
                    // LibarayHD+ is the parent licence of 'Library' licence, so we need to check this first
                    int count = 0;
                    while (true == result.Read())
                    {
                        // count records whether the first query produced a row. That decides
                        // whether the standalone query runs.
                        count++;

                        ProductLicense product = new ProductLicense();
                        product.CustomerId = result.GetValueOrDefault<int>("customer_id", 0);
                        product.Product = "Library";

                        XElement licence = new XElement("licence",
                            new XAttribute("licence_name", result.GetValueOrDefault<string>("name", "")),
                            new XAttribute("licence_key", result.GetValueOrDefault<string>("lic_key", "")));

                        // The encrypted payload is the serialised licence element carrying
                        // licence_name and licence_key attributes, each empty when its column is
                        // missing.
                        product.License = Encryption.Encrypt(licence.ToString());

                        product.IsLicensed = true;

                        // Only the exact value Trial marks a trial, and a missing type falls back
                        // to Trial.
                        string licenceType = result.GetValueOrDefault<string>("type", "Trial");
                        if (licenceType == "Trial")
                        {
                            product.IsTrial = true;
                        }
                        else
                        {
                            product.IsTrial = false;
                        }

                        // A missing expire_date is read as MaxValue.
                        product.ExpireDate = result.GetValueOrDefault<DateTime>("expire_date", DateTime.MaxValue);

                        products.Add(product);
                    }

                    // The first reader is closed before the same access object runs the second
                    // query.
                    result.Close();

                    // Library standalong e.g. Library
                    if (count == 0)
                    {
                        // Fallback query with the same columns and ordering, but lic_type_id 1 or
                        // 2 and parent_id 0.
                        access.Sql = string.Format(@"SELECT C.customer_id, L.expire_date, L.lic_key, C.office_id, L.type, L.name
                                    FROM cv_customer C
                                    JOIN cv_license L ON L.customer_id = C.customer_id
                                    WHERE C.deleted = '0'
                                        AND L.deleted = '0'
                                        AND L.lic_type_id BETWEEN 1 AND 2
                                        AND L.expire_date >= '{0}'
                                        AND L.parent_id = 0
                                    AND C.customer_id = '{1}'
                                    ORDER BY L.expire_date DESC
                                    LIMIT 1", todayAsString, ci.Id);

                        using (IDataReader subResult = access.Query())
                        {
                            while (true == subResult.Read())
                            {
                                // Mapped exactly as in the first loop, so both branches give the
                                // same product name and payload layout.
                                ProductLicense product = new ProductLicense();
                                product.CustomerId = subResult.GetValueOrDefault<int>("customer_id", 0);
                                product.Product = "Library";

                                XElement licence = new XElement("licence",
                                    new XAttribute("licence_name", subResult.GetValueOrDefault<string>("name", "")),
                                    new XAttribute("licence_key", subResult.GetValueOrDefault<string>("lic_key", "")));

                                product.License = Encryption.Encrypt(licence.ToString());

                                product.IsLicensed = true;

                                string licenceType = subResult.GetValueOrDefault<string>("type", "Trial");
                                if (licenceType == "Trial")
                                {
                                    product.IsTrial = true;
                                }
                                else
                                {
                                    product.IsTrial = false;
                                }

                                product.ExpireDate = subResult.GetValueOrDefault<DateTime>("expire_date", DateTime.MaxValue);

                                products.Add(product);
                            }

                            subResult.Close();
                        }
                    }


                }

                // Empty when neither query finds a current licence.
                return products.ToArray();
            }
        }
    }
}
