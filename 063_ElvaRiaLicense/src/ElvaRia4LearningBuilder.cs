/*
 * Finds a customer's curriculum content licence by trying three queries in turn and keeping the
 * first that yields any accepted licence. The order is the Curriculum+ Secondary type and subtype,
 * then type 7 licences with a parent, then type 7 licences without one. Every query passes
 * DateTime.MinValue as the expiry bound, so expired licences come back too, and
 * GetContentLicenceDetails sets IsLicensed by comparing with the date captured when the builder
 * was created. A row is dropped when its customer id is not positive, its office has no library
 * name, or ContentLibraryManager rejects the name; a dropped row makes Build move on to the next
 * query.
 */
using System;
using System.Collections.Generic;


namespace ElvaRia.License
{
    public class ElvaRia4LearningBuilder : IContentLicenseBuilder
    {
        /// <summary>
        /// Set once in the constructor, so an instance kept past midnight still compares expiry
        /// dates against the day it was created.
        /// </summary>
        DateTime today;
        ContentLibraryManager contentLibraryMgr;

        ContentLicense[] IContentLicenseBuilder.Build(int customerId)
        {
            // Sets the shared factory that the three query helpers use through
            // DbAccess.Factory.Create, so it has to happen before they run.
            DbAccess.Factory = new WSDbAcessFactory();
            List<ContentLicense> contentLicenses = null;

            // Curriculum+ Secondary publishing
            contentLicenses = GetContentLicenceCurriculumPlusSecondary(customerId);

            //if not any new publish style Curriculum (namely Primary(CVDL) or Secondary (NEW 4L)) , try find 4L lic.
            if(contentLicenses.Count <= 0)
            {
                // Reached when no row came back or every row was rejected, for example a UK office
                // whose library name is null.
                contentLicenses = GetContentLicence(customerId);
            }

            //if still not any new publish style Curriculum , try find legancy 4L lic.
            if (contentLicenses.Count <= 0)
            {
                contentLicenses = GetContentLicenceLegacy(customerId);
            }

            return contentLicenses.ToArray();
        }

        public ElvaRia4LearningBuilder()
        {
            today = DateTime.Today;
            contentLibraryMgr = new ContentLibraryManager(null); // null: use default service url as Constant.
        }

        /// <summary>
        /// Maps an office to its 4Learning library. AU and any unlisted office get "AU-4Learning",
        /// NZ gets "NZ-4Learning", and UK gets null, which makes the caller drop the row.
        /// </summary>
        string GetContentLibraryName(CountryOfficeCode officeId)
        {
            string libraryName = null;


            switch (officeId)
            {
                case CountryOfficeCode.AU:
                    {
                        libraryName = "AU-4Learning";
                        break;
                    }

                case CountryOfficeCode.UK:
                    {
                        // return nothing
                        break;
                    }

                case CountryOfficeCode.NZ:
                    {
                        libraryName = "NZ-4Learning";
                        break;
                    }

                default:
                    libraryName = "AU-4Learning";
                    break;
            }

            return libraryName;
        }

        /// <summary>
        /// Turns one query row into a ContentLicense, or returns null when the row must be skipped;
        /// callers add only non-null results.
        /// </summary>
        ContentLicense GetContentLicenceDetails(System.Data.IDataReader result)
        {
            var _customerId = result.GetValueOrDefault<int>("customer_id");

            if (_customerId <= 0)
            {
                return null;
            }

            // The stored number is cast straight to CountryOfficeCode, with AU passed as the
            // fallback. A number with no named member reaches the default branch of
            // GetContentLibraryName and maps to "AU-4Learning".
            var officeId = (CountryOfficeCode)result.GetValueOrDefault<int>("office_id", (int)CountryOfficeCode.AU);

            var _libraryName = GetContentLibraryName(officeId);
            if (string.IsNullOrEmpty(_libraryName))
            {
                return null;
            }

            // Even a mapped name is dropped when the library manager does not accept it for that
            // office.
            if (!contentLibraryMgr.IsLibraryNameValid(officeId, _libraryName))
            {
                return null;
            }
            var _license = result.GetValueOrDefault<string>("lic_key", "");
            var _isTrial = false;
            var licenceType = result.GetValueOrDefault<string>("type", "Trial");
            if ("Trial" == licenceType)
            {
                _isTrial = true;
            }

            var _expireDate = result.GetValueOrDefault<DateTime>("expire_date", DateTime.MaxValue);
            var _isLicensed = false;
            // Example: a licence that expired yesterday is still returned, but with IsLicensed
            // false; one expiring today stays licensed because the comparison is inclusive.
            if (_expireDate >= today)
            {
                _isLicensed = true;
            }

            var licence = new ContentLicense()
            {
                CustomerId = _customerId,
                ExpireDate = _expireDate,
                LibraryName = _libraryName,
                License = _license,
                IsLicensed = _isLicensed,
                IsTrial = _isTrial
            };

            return licence;
        }

        /// <summary>
        /// Curriculum+ Secondary publishing
        /// </summary>
        /// <param name="customerId"></param>
        /// <returns></returns>
        List<ContentLicense> GetContentLicenceCurriculumPlusSecondary(int customerId)
        {
            var list = new List<ContentLicense>();
            using (var db = (WSDbAccess)DbAccess.Factory.Create())
            {
                // Despite its name, this holds DateTime.MinValue, so the query's expire_date bound
                // admits every licence and expiry is judged later in GetContentLicenceDetails.
                var today_str = DateTime.MinValue.ToString("yyyy-M-d");
                // Fills {2} and {3} of the generic template with the Curriculum+ Secondary type
                // and subtype constants.
                db.Sql = string.Format(ContentLicenseBuilderSqls.SelectContentLicence, today_str, customerId, ContentLicences.CURRICULUM_LIBRARY_PLUS_SECONDARY, ContentLicences.LICENCE_SUB_TYPE_SECONDARY);
                using (var result = db.Query())
                {
                    while (result.Read())
                    {
                        var licence = GetContentLicenceDetails(result);
                        if (licence != null)
                        {
                            list.Add(licence);
                        }
                    }

                    result.Close();
                }
            }

            return list;
        }

        /// <summary>
        /// to respond new 4L case
        /// </summary>
        /// <param name="customerId"></param>
        /// <returns></returns>
        List<ContentLicense> GetContentLicence(int customerId)
        {
            var list = new List<ContentLicense>();
            using (var db = (WSDbAccess)DbAccess.Factory.Create())
            {
                var today_str = DateTime.MinValue.ToString("yyyy-M-d");
                // Type 7 with a parent; LIMIT 1 means at most one row, so the list holds zero or
                // one licence.
                db.Sql = string.Format(ContentLicenseBuilderSqls.SelectContentLicence4Learning, today_str, customerId);
                using (var result = db.Query())
                {
                    while (result.Read())
                    {
                        var licence = GetContentLicenceDetails(result);
                        if (licence != null)
                        {
                            list.Add(licence);
                        }
                    }

                    result.Close();
                }
            }

            return list;
        }

        /// <summary>
        /// to respond legacy 4L case
        /// </summary>
        /// <param name="customerId"></param>
        /// <returns></returns>
        List<ContentLicense> GetContentLicenceLegacy(int customerId)
        {
            var list = new List<ContentLicense>();
            using (var db = (WSDbAccess)DbAccess.Factory.Create())
            {
                var today_str = DateTime.MinValue.ToString("yyyy-M-d");
                db.Sql = string.Format(ContentLicenseBuilderSqls.SelectContentLicence4LearningLegacy, today_str, customerId);
                using (var result = db.Query())
                {
                    while (result.Read())
                    {
                        var licence = GetContentLicenceDetails(result);
                        if (licence!=null)
                        {
                            list.Add(licence);
                        }
                    }

                    result.Close();
                }
            }

            return list;
        }
    }

}
