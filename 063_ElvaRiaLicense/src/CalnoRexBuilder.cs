/*
 * Looks up one customer's newest unexpired, non-deleted licence of type 5 and returns it as a
 * product licence. Build sets the shared DbAccess.Factory, runs a single query through a
 * WSDbAccess, and maps each returned row to a ProductLicense. Because of LIMIT 1, the array holds
 * zero or one entry.
 */
using System;
using System.Collections.Generic;


namespace ElvaRia.License
{
    public class CalnoRexBuilder : IProductLicenseBuilder
    {
        public ProductLicense[] Build(CustomInfo ci)
        {
            // The factory is a member of DbAccess itself, so this assignment replaces whatever
            // factory an earlier builder set before Create is called.
            DbAccess.Factory = new WSDbAcessFactory();
            using (var db = (WSDbAccess)DbAccess.Factory.Create())
            {
                // The customer id and today's date are inserted as text, and the date has no zero
                // padding on month or day. ORDER BY expire_date DESC with LIMIT 1 keeps only the
                // licence that runs longest.
                db.Sql = string.Format(@"SELECT C.customer_id, L.expire_date, L.lic_key, C.office_id, L.type
                                    FROM cv_customer C
                                    JOIN cv_license L ON L.customer_id = C.customer_id
                                    WHERE C.deleted = '0'
                                        AND L.deleted = '0'
                                        AND L.lic_type_id = '5'
                                        AND L.expire_date >= '{0}'
                                    AND C.customer_id = '{1}'
                                    ORDER BY L.expire_date DESC
                                    LIMIT 1", DateTime.Now.ToString("yyyy-M-d"), ci.Id);

                using (var result = db.Query())
                {
                    var list = new List<ProductLicense>();
                    while (result.Read())
                    {
                        var licence = new ProductLicense();
                        licence.CustomerId = result.GetValueOrDefault<int>("customer_id");
                        licence.Product = "AccessManager";
                        licence.License = result.GetValueOrDefault<string>("lic_key", "");
                        // Always true here, because rows that expired before today never pass the
                        // query filter.
                        licence.IsLicensed = true;
                        var licenceType = result.GetValueOrDefault<string>("type", "Trial");
                        // Only the exact, case-sensitive value "Trial" marks a trial; "trial" or
                        // any other type gives IsTrial false.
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
