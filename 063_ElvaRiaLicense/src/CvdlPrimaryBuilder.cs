/*
 * Produces the content licences for the primary content library of one customer. Build tries three
 * SQL templates in turn: the primary collection, then the current CVDL primary query, then the
 * legacy query. It keeps the first one that yields any licence. Every row from every query passes
 * through GetContentLicenceDetails. There the office id picks a library name, the library manager
 * must accept that name, and the expiry and trial flags are derived. The date used for the expiry
 * check is fixed when the builder is constructed.
 */
using System;
using System.Collections.Generic;
using System.Data;
using System.Linq;

namespace ElvaRia.License
{
    public class CvdlPrimaryBuilder : IContentLicenseBuilder
    {
        /// <summary>
        /// Captured once in the constructor, so a builder kept past midnight still judges expiry
        /// against its construction day.
        /// </summary>
        DateTime today;
        readonly ContentLibraryManager contentLibraryMgr;

        public CvdlPrimaryBuilder()
        {
            today = DateTime.Today;
            contentLibraryMgr = new ContentLibraryManager(null);
        }

        /// <summary>
        /// Fallback order matters: if the primary collection yields one licence, the other two
        /// queries are never run; the legacy query runs only when both earlier ones return nothing.
        /// </summary>
        ContentLicense[] IContentLicenseBuilder.Build(int customerId)
        {
            // Sets the shared static factory that the three query helpers use through
            // DbAccess.Factory.Create.
            DbAccess.Factory = new WSDbAcessFactory();

            List<ContentLicense> licenses = null;

            licenses = GetContentLicenceElvaRiaPrimaryCollection(customerId);

            if (licenses.Count <= 0)
                licenses = GetContentLicence(customerId);

            if (licenses.Count <= 0)
                licenses = GetContentLicenceLegacy(customerId);

            return licenses.ToArray();
        }

        /// <summary>
        /// Maps an office to its library name; CA gets its own name, and any unlisted value falls
        /// back to the AU library.
        /// </summary>
        string GetContentLibraryName(CountryOfficeCode officeId)
        {
            string libraryName = null;

            switch (officeId)
            {
                case CountryOfficeCode.AU:
                    libraryName = "AU-CVDLPrimary";
                    break;
                case CountryOfficeCode.UK:
                    libraryName = "UK-CVDLPrimary";
                    break;
                case CountryOfficeCode.NZ:
                    libraryName = "NZ-CVDLPrimary";
                    break;
                case CountryOfficeCode.CA:
                    libraryName = "CA-CVDLElementry";
                    break;
                default:
                    libraryName = "AU-CVDLPrimary";
                    break;
            }
            return libraryName;
        }

        /// <summary>
        /// Turns one licence row into a ContentLicense, or returns null to skip the row when
        /// customer_id is missing or not positive, or when the manager rejects the office/library
        /// pair.
        /// </summary>
        ContentLicense GetContentLicenceDetails(IDataReader result)
        {
            int cid = result.GetValueOrDefault<int>("customer_id", 0);
            
            if (cid <= 0)
                return null;
            
            // A missing office_id defaults to AU; an unknown number is still cast to the enum and
            // then takes the AU default in GetContentLibraryName.
            CountryOfficeCode officeId = (CountryOfficeCode)result.GetValueOrDefault<int>("office_id", (int)CountryOfficeCode.AU);
            string libraryName = GetContentLibraryName(officeId);
            
            if (String.IsNullOrEmpty(libraryName))
                return null;
            
            if (!contentLibraryMgr.IsLibraryNameValid(officeId, libraryName))
                return null;
            
            string licenseKey = result.GetValueOrDefault<string>("lic_key", "");
            
            bool isTrial = false;
            
            // A missing type column counts as "Trial", so only rows with some other explicit type
            // are non-trial.
            if (result.GetValueOrDefault<string>("type", "Trial") == "Trial")
                isTrial = true;
            
            // A missing expiry date becomes DateTime.MaxValue, so such a row is always licensed; a
            // date equal to today still counts as licensed because the comparison is >=.
            DateTime expireDate = result.GetValueOrDefault<DateTime>("expire_date", DateTime.MaxValue);
            bool isLicensed = expireDate >= today;

            ContentLicense license = new ContentLicense
            {
                CustomerId = cid,
                ExpireDate = expireDate,
                LibraryName = libraryName,
                License = licenseKey,
                IsLicensed = isLicensed,
                IsTrial = isTrial
            };

            return license;
        }

        List<ContentLicense> GetContentLicenceElvaRiaPrimaryCollection(int customerId)
        {
            List<ContentLicense> licences = new List<ContentLicense>();
            
            using (WSDbAccess db = (WSDbAccess)DbAccess.Factory.Create())
            {
                // DateTime.MinValue formatted this way gives "0001-1-1", and it is passed as the
                // first template argument.
                string expireDate = DateTime.MinValue.ToString("yyyy-M-d");
                
                // The template receives the date, the customer id, the collection licence constant
                // and the primary subtype constant as arguments 0 to 3.
                db.Sql = string.Format(ContentLicenseBuilderSqls.SelectContentLicence, 
                    expireDate, 
                    customerId, 
                    ContentLicences.ELVARIA_PRIMARY_COLLECTION, 
                    ContentLicences.LICENCE_SUB_TYPE_PRIMARY);

                using (IDataReader result = db.Query())
                {
                    while (result.Read())
                    {
                        ContentLicense license = GetContentLicenceDetails(result);

                        if (license != null)
                            licences.Add(license);
                    }

                    result.Close();
                }
            }

            return licences;
        }

        List<ContentLicense> GetContentLicence(int customerId)
        {
            List<ContentLicense> licences = new List<ContentLicense>();

            using (WSDbAccess db = (WSDbAccess)DbAccess.Factory.Create())
            {
                string expireDate = DateTime.MinValue.ToString("yyyy-M-d");
                
                // Same row handling as the collection query, but this template takes only the date
                // and the customer id.
                db.Sql = string.Format(ContentLicenseBuilderSqls.SelectContentLicenceCvdlPrimary, expireDate, customerId);

                using (IDataReader result = db.Query())
                {
                    while (result.Read())
                    {
                        ContentLicense license = GetContentLicenceDetails(result);

                        if (license != null)
                            licences.Add(license);
                    }

                    result.Close();
                }
            }

            return licences;
        }

        List<ContentLicense> GetContentLicenceLegacy(int customerId)
        {
            List<ContentLicense> licences = new List<ContentLicense>();

            using (WSDbAccess db = (WSDbAccess)DbAccess.Factory.Create())
            {
                string expireDate = DateTime.MinValue.ToString("yyyy-M-d");
                
                // The legacy template is filled the same way as the CVDL primary one: date first,
                // then customer id.
                db.Sql = string.Format(ContentLicenseBuilderSqls.SelectContentLicenceCvdlPrimaryLegacy, expireDate, customerId);

                using (IDataReader result = db.Query())
                {
                    while (result.Read())
                    {
                        ContentLicense license = GetContentLicenceDetails(result);

                        if (license != null)
                            licences.Add(license);
                    }

                    result.Close();
                }
            }

            return licences;
        }
    }
}
