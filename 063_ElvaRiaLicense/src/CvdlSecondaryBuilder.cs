/*
 * Finds a customer's CVDL Secondary content licences by trying up to three database queries in
 * turn and keeping the first non-empty result. Build installs the web-service database factory.
 * Each query helper then opens its own WSDbAccess, runs one SQL template from
 * ContentLicenseBuilderSqls and turns every row into a ContentLicense through
 * GetContentLicenceDetails. That shared row mapper drops rows with no positive customer id, and
 * rows whose office-specific library name fails ContentLibraryManager validation. It judges expiry
 * against the date captured when the builder was constructed.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;

namespace ElvaRia.License
{
    public class CvdlSecondaryBuilder : IContentLicenseBuilder
    {
        /// <summary>
        /// Date captured once in the constructor, and every row is judged against it. A builder
        /// kept alive past midnight therefore keeps using the earlier day.
        /// </summary>
        DateTime today;
        ContentLibraryManager contentLibraryMgr;

        /// <summary>
        /// Explicit interface implementation, so it is reachable only through an
        /// IContentLicenseBuilder reference. Each fallback runs only when the previous query gave
        /// no usable rows, so legacy rows are ignored whenever newer data exists. The result is an
        /// empty array when all three queries find nothing.
        /// </summary>
        ContentLicense[] IContentLicenseBuilder.Build(int customerId)
        {
            // Must be set before the helpers below run, since each of them creates its connection
            // from DbAccess.Factory and casts it to WSDbAccess.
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

        public CvdlSecondaryBuilder()
        {
            today = DateTime.Today;
            contentLibraryMgr = new ContentLibraryManager(null);
        }

        /// <summary>
        /// Maps an office code to its library name. Any office other than AU, UK, NZ or CA falls
        /// back to the AU name, including an unknown value cast from office_id.
        /// </summary>
        private string GetContentLibraryName(CountryOfficeCode officeId)
        {
            string contentLibraryName = null;

            switch (officeId)
            {
                case CountryOfficeCode.AU:
                    contentLibraryName = "AU-CVDLSecondary";
                    break;
                case CountryOfficeCode.UK:
                    contentLibraryName = "UK-CVDLSecondary";
                    break;
                case CountryOfficeCode.NZ:
                    contentLibraryName = "NZ-CVDLSecondary";
                    break;
                case CountryOfficeCode.CA:
                    contentLibraryName = "CA-CVDLSecondary";
                    break;
                default:
                    contentLibraryName = "AU-CVDLSecondary";
                    break;
            }

            return contentLibraryName;
        }

        /// <summary>
        /// Maps the current reader row to a licence, or returns null so the caller skips the row.
        /// </summary>
        private ContentLicense GetContentLicenceDetails(IDataReader result)
        {
            int customerId = result.GetValueOrDefault<int>("customer_id", 0);

            // A customer_id of zero or less, including the default 0, rejects the row.
            if (customerId <= 0)
                return null;
            
            // check to make sure the coutnry code is valid
            int officeId = result.GetValueOrDefault<int>("office_id", 1);
            // office_id defaults to 1 when absent. The int is cast without a range check, so an
            // unmapped number reaches the default branch of GetContentLibraryName.
            CountryOfficeCode countryOfficeId = (CountryOfficeCode)officeId;
            string contentLibraryName = GetContentLibraryName(countryOfficeId);

            if (string.IsNullOrEmpty(contentLibraryName))
                return null;

            // Rows whose office and library name pair is rejected by ContentLibraryManager are
            // dropped rather than returned as unlicensed.
            if (false == contentLibraryMgr.IsLibraryNameValid(countryOfficeId, contentLibraryName))
                return null;

            string licenceKey = result.GetValueOrDefault<string>("lic_key", "");
            bool isTrial = false;
            // A missing type counts as a trial. The comparison is exact and case-sensitive, so
            // only the value Trial sets IsTrial.
            string licenceType = result.GetValueOrDefault<string>("type", "Trial");
            if (licenceType == "Trial")
                isTrial = true;

            // A missing expire_date becomes DateTime.MaxValue, which always passes the check
            // below, so such a row is treated as licensed.
            DateTime expireDate = result.GetValueOrDefault<DateTime>("expire_date", DateTime.MaxValue);

            // The test is inclusive: a licence expiring on the captured day is still licensed.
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
        /// First lookup. It fills the shared licence template with the current date, the customer
        /// id, and the curriculum-plus-secondary library and secondary sub-type constants.
        /// </summary>
        private List<ContentLicense> GetContentLicenceCurriculumPlusSecondary(int customerId)
        {
            List<ContentLicense> products = new List<ContentLicense>();

            // The factory must return a WSDbAccess; otherwise the as-cast gives null and the first
            // property assignment throws.
            using (WSDbAccess access = (DbAccess.Factory.Create() as WSDbAccess))
            {
                DateTime defaultExpireDate = DateTime.Now;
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
            }

            return products;
        }

        /// <summary>
        /// Second lookup, using the CVDL Secondary template with DateTime.MinValue formatted as the
        /// date argument, plus the customer id.
        /// </summary>
        private List<ContentLicense> GetContentLicence(int customerId)
        {
            List<ContentLicense> products = new List<ContentLicense>();

            using (WSDbAccess access = (DbAccess.Factory.Create() as WSDbAccess))
            {
                DateTime defaultExpireDate = DateTime.MinValue;
                string defaultExpireDateAsString = defaultExpireDate.ToString("yyyy-M-d");

                access.Sql = string.Format(ContentLicenseBuilderSqls.SelectContentLicenceCvdlSecondary, defaultExpireDateAsString, customerId);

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

        /// <summary>
        /// Last lookup, using the legacy CVDL Secondary template with the same two arguments as
        /// GetContentLicence.
        /// </summary>
        private List<ContentLicense> GetContentLicenceLegacy(int customerId)
        {
            List<ContentLicense> products = new List<ContentLicense>();

            using (WSDbAccess access = (DbAccess.Factory.Create() as WSDbAccess))
            {
                DateTime defaultExpireDate = DateTime.MinValue;
                string defaultExpireDateAsString = defaultExpireDate.ToString("yyyy-M-d");

                access.Sql = string.Format(ContentLicenseBuilderSqls.SelectContentLicenceCvdlSecondaryLegacy, defaultExpireDateAsString, customerId);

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
