/*
 * Looks up a customer's Discovery Education content licences by trying three SQL templates in
 * priority order and returning the first non-empty set. Each query helper runs one template from
 * ContentLicenseBuilderSqls through a fresh WSDbAccess and passes every row to
 * GetContentLicenceDetails. That mapper picks the office's library name, validates it with
 * ContentLibraryManager, and works out trial and licensed status. Rows that fail any check are
 * dropped, so an empty array means no query produced a usable row.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;

namespace ElvaRia.License
{
    public class ElvaRiaDiscoveryBuilder : IContentLicenseBuilder
    {
        /// <summary>
        /// Fixed at construction and used as the IsLicensed cutoff for every row this instance
        /// maps.
        /// </summary>
        DateTime today;
        ContentLibraryManager contentLibraryMgr;

        /// <summary>
        /// Reachable only through the IContentLicenseBuilder interface. The
        /// curriculum-plus-secondary lookup wins whenever it yields any row. The Discovery and
        /// legacy Discovery templates are consulted, in that order, only after an empty result.
        /// </summary>
        ContentLicense[] IContentLicenseBuilder.Build(int customerId)
        {
            // Set before any helper runs, because each helper builds its connection from this
            // factory.
            DbAccess.Factory = new WSDbAcessFactory();
            List<ContentLicense> products = null;

            // Look for Curriculum + Secondary First
            products = GetContentLicenceCurriculumPlusSecondary(customerId);

            // New Method
            if (products.Count <= 0)
            {
                products = GetContentLicence(customerId);
            }

            // Legacy Method
            if (products.Count <= 0)
            {
                products = GetContentLicenceLegacy(customerId);
            }

            return products.ToArray();
        }

        public ElvaRiaDiscoveryBuilder()
        {
            today = DateTime.Today;
            contentLibraryMgr = new ContentLibraryManager(null);
        }

        /// <summary>
        /// Only AU, UK and NZ have their own library names. CA and any other or unknown office,
        /// including an out-of-range office_id, resolve to the AU library.
        /// </summary>
        private string GetContentLibraryName(CountryOfficeCode officeId)
        {
            string contentLibraryName = null;

            switch (officeId)
            {
                case CountryOfficeCode.AU:
                    contentLibraryName = "AU-DiscoveryEducation";
                    break;
                case CountryOfficeCode.UK:
                    contentLibraryName = "UK-DiscoveryEducation";
                    break;
                case CountryOfficeCode.NZ:
                    contentLibraryName = "NZ-DiscoveryEducation";
                    break;
                default:
                    contentLibraryName = "AU-DiscoveryEducation";
                    break;
            }

            return contentLibraryName;
        }

        private ContentLicense GetContentLicenceDetails(IDataReader result)
        {
            int customerId = result.GetValueOrDefault<int>("customer_id", 0);

            // A customer_id of zero or less, including the default 0, skips the row.
            if (customerId <= 0)
                return null;

            // check to make sure the coutnry code is valid
            int officeId = result.GetValueOrDefault<int>("office_id", 1);
            // Plain enum cast. office_id falls back to 1 when absent and is not range-checked
            // here.
            CountryOfficeCode countryOfficeId = (CountryOfficeCode)officeId;
            string contentLibraryName = GetContentLibraryName(countryOfficeId);

            if (string.IsNullOrEmpty(contentLibraryName))
                return null;

            // A library name that ContentLibraryManager does not accept for this office drops the
            // row.
            if (false == contentLibraryMgr.IsLibraryNameValid(countryOfficeId, contentLibraryName))
                return null;

            string licenceKey = result.GetValueOrDefault<string>("lic_key", "");
            bool isTrial = false;
            // Trial is the fallback when type is missing. Any value other than the exact string
            // Trial gives IsTrial false.
            string licenceType = result.GetValueOrDefault<string>("type", "Trial");
            if (licenceType == "Trial")
                isTrial = true;

            DateTime expireDate = result.GetValueOrDefault<DateTime>("expire_date", DateTime.MaxValue);

            // Expiry on the captured day itself still counts as licensed. An absent expire_date
            // defaults to MaxValue and so is always licensed.
            bool isLicensed = expireDate >= today;

            ContentLicense product = new ContentLicense()
            {
                CustomerId = customerId,
                ExpireDate = expireDate,
                LibraryName = contentLibraryName,
                License = licenceKey,
                IsLicensed = isLicensed,
                IsTrial = isTrial
            };

            return product;
        }

        #region Discovery
        /// <summary>
        /// Highest-priority lookup. It passes the shared licence template DateTime.MinValue as the
        /// date argument, the customer id, and the curriculum-plus-secondary and secondary sub-type
        /// constants.
        /// </summary>
        private List<ContentLicense> GetContentLicenceCurriculumPlusSecondary(int customerId)
        {
            List<ContentLicense> products = new List<ContentLicense>();

            // The factory set in Build must produce a WSDbAccess, since the as-cast yields null
            // for any other type.
            using (WSDbAccess access = (DbAccess.Factory.Create() as WSDbAccess))
            {
                DateTime defaultExpireDate = DateTime.MinValue;
                string defaultExpireDateAsString = defaultExpireDate.ToString("yyyy-M-d");

                access.Sql = string.Format(ContentLicenseBuilderSqls.SelectContentLicence, defaultExpireDateAsString, customerId, ContentLicences.CURRICULUM_LIBRARY_PLUS_SECONDARY, ContentLicences.LICENCE_SUB_TYPE_SECONDARY);

                using (IDataReader result = access.Query())
                {
                    while (result.Read())
                    {
                        ContentLicense product = GetContentLicenceDetails(result);

                        if (product != null)
                        {
                            products.Add(product);
                        }
                    }
                    result.Close();
                }

                // Returning inside the using block still disposes the access object.
                return products;
            }
        }

        /// <summary>
        /// Middle lookup, using the Discovery template with the MinValue date argument and the
        /// customer id.
        /// </summary>
        private List<ContentLicense> GetContentLicence(int customerId)
        {
            List<ContentLicense> products = new List<ContentLicense>();

            using (WSDbAccess access = (DbAccess.Factory.Create() as WSDbAccess))
            {
                DateTime defaultExpireDate = DateTime.MinValue;
                string defaultExpireDateAsString = defaultExpireDate.ToString("yyyy-M-d");

                access.Sql = string.Format(ContentLicenseBuilderSqls.SelectContentLicenceDiscovery, defaultExpireDateAsString, customerId);

                using (IDataReader result = access.Query())
                {
                    while (result.Read())
                    {
                        ContentLicense product = GetContentLicenceDetails(result);

                        if (product != null)
                        {
                            products.Add(product);
                        }
                    }
                    result.Close();
                }

                return products;
            }
        }

        /// <summary>
        /// Last-resort lookup, using the legacy Discovery template with the same two arguments.
        /// </summary>
        private List<ContentLicense> GetContentLicenceLegacy(int customerId)
        {
            List<ContentLicense> products = new List<ContentLicense>();

            using (WSDbAccess access = (DbAccess.Factory.Create() as WSDbAccess))
            {
                DateTime defaultExpireDate = DateTime.MinValue;
                string defaultExpireDateAsString = defaultExpireDate.ToString("yyyy-M-d");
                
                access.Sql = string.Format(ContentLicenseBuilderSqls.SelectContentLicenceDiscoveryLegacy, defaultExpireDateAsString , customerId);

                using (IDataReader result = access.Query())
                {
                    while (result.Read())
                    {
                        ContentLicense product = GetContentLicenceDetails(result);

                        if (product != null)
                        {
                            products.Add(product);
                        }
                    }
                    result.Close();
                }
            }

            return products;
        }
        #endregion
    }
}
