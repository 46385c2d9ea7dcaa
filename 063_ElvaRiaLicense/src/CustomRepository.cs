/*
 * Loads customer records from the MySQL customer tables and turns them into CustomInfo objects.
 * The public lookups build a WHERE condition, and GetCustomInfosByFilter runs one shared SELECT
 * with it. GetCustomInfosByFilter maps each row, derives the country from office_id and recomputes
 * the activation key from the id. GetCustomIds runs its own query and lists the ids of live
 * customers that hold a type-1 licence.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.Data;

namespace ElvaRia.License
{
    public class CustomRepository : ICustomRepository
    {
        /// <summary>
        /// Resolves an activation key to exactly one customer: the key becomes a numeric id, and
        /// the id becomes an equality condition for the shared query.
        /// </summary>
        public CustomInfo GetCustomInfo(string key)
        {
            int customId = CustomKeyIdConverter.ToCustomId(key);
            
            // For key-derived id 42 the condition is "C.customer_id = 42", which WSDbAccess.Query
            // appends as " where C.deleted = 0 and C.customer_id = 42", so deleted customers are
            // not found.
            string sqlCondition = string.Format("C.customer_id = {0}", customId);
            
            CustomInfo[] customInfos = GetCustomInfosByFilter(sqlCondition);

            // No matching row, including a deleted or unknown customer, surfaces as
            // LicenseException rather than null.
            if (!customInfos.Any())
            {
                throw new LicenseException("The activation key does not exist.");
            }

            // Single throws if the joins ever yield more than one row for the id.
            return customInfos.Single();
        }

        public CustomInfo[] GetCustomInfos(int startCustomId, int maxCount)
        {
            // The LIMIT rides inside the condition text, so startCustomId 100 and maxCount 50 give
            // "... where C.deleted = 0 and C.customer_id >= 100 LIMIT 50".
            string sqlCondition = string.Format("C.customer_id >= {0} LIMIT {1}", startCustomId, maxCount);
            
            return GetCustomInfosByFilter(sqlCondition);
        }

        /// <summary>
        /// Runs the customer SELECT with an optional condition and maps every returned row into a
        /// CustomInfo.
        /// </summary>
        private CustomInfo[] GetCustomInfosByFilter(string condition)
        {
            // Each call replaces the static factory shared through DbAccess before creating a
            // connection from it.
            DbAccess.Factory = new WSDbAcessFactory();

            using (WSDbAccess db = (WSDbAccess)DbAccess.Factory.Create())
            {
                // The state and country joins are inner, so a customer whose state_id has no
                // matching state or country row is dropped; institution is a left join, so a
                // customer without one still appears, with Institution "".
                db.Sql = @"SELECT C.customer_id AS school_id
                                    ,C.name AS school_name
                                    ,S.name AS state
                                    ,CN.name AS country
                                    ,C.address_1
                                    ,C.address_2
                                    ,C.suburb
                                    ,C.postcode
                                    ,C.ship_addr_1
                                    ,C.ship_addr_2
                                    ,C.ship_suburb
                                    ,C.ship_postcode
                                    ,C.office_id
                                    ,I.name AS institution
                                FROM cv_customer C 
                                JOIN cv_state S ON C.state_id = S.state_id
                                JOIN cv_country CN ON CN.country_id = S.country_id
                                LEFT JOIN cv_institution I ON I.institution_id = C.institution_id";
                
                // With a null or empty condition no WHERE is appended, so deleted customers are
                // returned too.
                if (!string.IsNullOrEmpty(condition))
                    db.Condition = condition;

                using (IDataReader rs = db.Query())
                {
                    List<CustomInfo> customs = new List<CustomInfo>();

                    while (rs.Read())
                    {
                        CustomInfo cust = new CustomInfo();

                        cust.Id = rs.GetValueOrDefault("school_id", 0);
                        cust.SchoolName = rs.GetValueOrDefault("school_name", "");
                        cust.State = rs.GetValueOrDefault("state", "");
                        // office_id 1 to 4 maps to AU, UK, NZ and CA; a missing value (0) or any
                        // other number falls back to AU.
                        switch (rs.GetValueOrDefault("office_id", 0))
                        {
                            case 1:
                                cust.Country = CountryOfficeCode.AU;
                                break;
                            case 2:
                                cust.Country = CountryOfficeCode.UK;
                                break;
                            case 3:
                                cust.Country = CountryOfficeCode.NZ;
                                break;
                            case 4:
                                cust.Country = CountryOfficeCode.CA;
                                break;
                            default:
                                cust.Country = CountryOfficeCode.AU;
                                break;
                        }

                        cust.Address1 = rs.GetValueOrDefault("address_1", "");
                        cust.Address2 = rs.GetValueOrDefault("address_2", "");
                        cust.Suburb = rs.GetValueOrDefault("suburb", "");
                        cust.Postcode = rs.GetValueOrDefault("postcode", "");
                        cust.ShipAddress1 = rs.GetValueOrDefault("ship_addr_1", "");
                        cust.ShipAddress2 = rs.GetValueOrDefault("ship_addr_2", "");
                        cust.ShipSuburb = rs.GetValueOrDefault("ship_suburb", "");
                        cust.ShipPostcode = rs.GetValueOrDefault("ship_postcode", "");
                        cust.Institution = rs.GetValueOrDefault("institution", "");

                        // The key is rebuilt from the id rather than read from the row, so it
                        // comes out of the same converter that GetCustomInfo uses to decode keys.
                        cust.Key = CustomKeyIdConverter.ToKey(cust.Id);

                        customs.Add(cust);
                    }

                    rs.Close();

                    return customs.ToArray();
                }
            }
        }

        /// <summary>
        /// Returns ascending, distinct ids of non-deleted customers in offices 1 to 4 with a
        /// non-zero state_id and at least one non-deleted licence of type 1.
        /// </summary>
        public int[] GetCustomIds()
        {
            DbAccess.Factory = new WSDbAcessFactory();

            using (WSDbAccess db = (WSDbAccess)DbAccess.Factory.Create())
            {
                // Condition is never set here, so Query sends this WHERE clause unchanged.
                db.Sql = @"SELECT DISTINCT C.customer_id
                        FROM cv_customer C
                        JOIN cv_license L ON L.customer_id = C.customer_id
                        WHERE C.deleted = '0' 
	                        AND C.office_id BETWEEN 1 AND 4
	                        AND C.state_id <> 0
                            AND L.lic_type_id = '1'
	                        AND L.deleted = '0'
                        ORDER BY C.customer_id";

                using (IDataReader rs = db.Query())
                {
                    List<int> customIds = new List<int>();

                    while (rs.Read())
                    {
                        customIds.Add(rs.GetValueOrDefault("customer_id", 0));
                    }

                    rs.Close();

                    return customIds.ToArray();
                }
            }
        }
    }
}
