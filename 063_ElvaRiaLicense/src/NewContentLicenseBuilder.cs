/*
 * Builds content licences from the licence table for one configured licence type and subtype. The
 * constructor fixes the type and subtype ids and an office-to-library lookup list. Build queries
 * the newest non-deleted child licence of that type and subtype for the customer. It maps the one
 * row it can get into a ContentLicense, taking the library name from the binding for the
 * customer's office.
 */
using System;
using MySql.Data;
using System.Data;
using System.Collections.Generic;
using MySql.Data.MySqlClient;

namespace ElvaRia.License
{
    public class NewContentLicenseBuilder : IContentLicenseBuilder
    {
        public int LicenseTypeId { get; protected set; }
        public int LicenseSubTypeId { get; protected set; }
        public List<OfficeToLibraryBinding> NameBindings { get; protected set; }

        /// <summary>
        /// Bindings are copied into a fresh list; with none passed, no row can get a library name.
        /// </summary>
        public NewContentLicenseBuilder(int licenseTypeId, int licenseSubTypeId, params OfficeToLibraryBinding[] bindings)
        {
            this.LicenseTypeId = licenseTypeId;
            this.LicenseSubTypeId = licenseSubTypeId;

            NameBindings = new List<OfficeToLibraryBinding>();
            foreach (OfficeToLibraryBinding b in bindings)
            {
                NameBindings.Add(b);
            }
        }

        public ContentLicense[] Build(int customId)
        {
            DbAccess.Factory = new WSDbAcessFactory();
            
            using (WSDbAccess db = (WSDbAccess)DbAccess.Factory.Create())
            {
                // DateTime.MinValue formatted this way gives "0001-1-1", so the expiry filter in
                // the query keeps expired licences as well.
                string expireDate = DateTime.MinValue.ToString("yyyy-M-d");
                DateTime now = DateTime.Today;

                var licences = new List<ContentLicense>();

                // Only child licences (parent_id not 0) qualify, and ORDER BY expire_date DESC
                // with LIMIT 1 returns at most the latest-expiring one, so the result has zero or
                // one element.
                db.Sql =
                        string.Format(@"SELECT C.customer_id, L.expire_date, L.lic_key, C.office_id, L.type, L.name
                        FROM cv_customer C
                        JOIN cv_license L ON L.customer_id = C.customer_id
                        WHERE C.deleted = '0'
                        AND L.deleted = '0'
                        AND L.lic_type_id = {2}
                        AND L.subtype_id = {3}
                        AND L.parent_id <> 0
                        AND L.expire_date >= '{0}'
                        AND C.customer_id = '{1}'
                        ORDER BY L.expire_date DESC
                        LIMIT 1;", expireDate, customId, this.LicenseTypeId, this.LicenseSubTypeId);


                using (IDataReader result = db.Query())
                {
                    while (result.Read())
                    {
                        ContentLicense cl = new ContentLicense();
                        cl.CustomerId = result.GetValueOrDefault<int>("customer_id", 0);
                        CountryOfficeCode officeId =
                            (CountryOfficeCode)result.GetValueOrDefault<int>("office_id", (int)CountryOfficeCode.AU);

                        // Find takes the first binding for the office; with no matching binding
                        // LibraryName stays at its default.
                        var binding = this.NameBindings.Find(x => x.OfficeId == officeId);
                        if (binding != null)
                        {
                            cl.LibraryName = binding.LibraryName;
                        }

                        // Content licences from this builder never carry a key string, even though
                        // lic_key is selected.
                        cl.License = "";

                        // A missing type column counts as "Trial".
                        if (result.GetValueOrDefault<string>("type", "Trial") == "Trial")
                            cl.IsTrial = true;
                        else
                            cl.IsTrial = false;


                        // The comparison is strict, unlike CvdlPrimaryBuilder: a licence expiring
                        // today is reported as unlicensed, and one expiring tomorrow as licensed.
                        // A missing date becomes MaxValue and is licensed.
                        cl.ExpireDate = result.GetValueOrDefault<DateTime>("expire_date", DateTime.MaxValue);
                        if (cl.ExpireDate > now)
                            cl.IsLicensed = true;
                        else
                            cl.IsLicensed = false;

                        licences.Add(cl);
                    }

                    result.Close();
                }
                return licences.ToArray();
            }
        }
    }
}
