/*
 * Holds the SQL templates that content licence builders fill in with string.Format. Each template
 * joins cv_customer to cv_license, skips deleted rows and returns at most the one licence with the
 * latest expire_date for a customer. In every template {0} is the lowest allowed expire_date and
 * {1} the customer id; only SelectContentLicence also takes {2} for lic_type_id and {3} for
 * subtype_id. Non-legacy templates require parent_id <> 0 and also select L.name, while Legacy
 * templates require parent_id = 0 and leave name out.
 */
namespace ElvaRia.License
{
    class ContentLicenseBuilderSqls
    {

		/// <summary>
		/// Generic form where callers choose the licence type and subtype, as
		/// ElvaRia4LearningBuilder and ElvaRiaGettyImagesBuilder do.
		/// </summary>
		public static string SelectContentLicence = @"
				SELECT C.customer_id, L.expire_date, L.lic_key, C.office_id, L.type, L.name 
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
				LIMIT 1;
				";


		/// <summary>
		/// Type 7 licences that have a parent, with any subtype.
		/// </summary>
		public static string SelectContentLicence4Learning = @"
				SELECT C.customer_id, L.expire_date, L.lic_key, C.office_id, L.type, L.name 
				FROM cv_customer C 
				JOIN cv_license L ON L.customer_id = C.customer_id 
				WHERE C.deleted = '0' 
				AND L.deleted = '0' 
				AND L.lic_type_id = 7 
				AND L.parent_id <> 0 
				AND L.expire_date >= '{0}' 
				AND C.customer_id = '{1}' 
				ORDER BY L.expire_date DESC 
				LIMIT 1;
				";

		/// <summary>
		/// Type 7 licences with parent_id 0; the result has no name column.
		/// </summary>
		public static string SelectContentLicence4LearningLegacy = @"
				SELECT C.customer_id, L.expire_date, L.lic_key, C.office_id, L.type 
				FROM cv_customer C 
				JOIN cv_license L ON L.customer_id = C.customer_id 
				WHERE C.deleted = '0' 
				AND L.deleted = '0' 
				AND L.lic_type_id = '7' 
				AND L.expire_date >= '{0}' 
				AND L.parent_id = 0 
				AND C.customer_id = '{1}' 
				ORDER BY L.expire_date DESC 
				LIMIT 1;
				";

		/// <summary>
		/// Type 14, subtype 1, with a parent.
		/// </summary>
		public static string SelectContentLicenceCvdlPrimary = @"
				SELECT C.customer_id, L.expire_date, L.lic_key, C.office_id, L.type, L.name 
				FROM cv_customer C 
				JOIN cv_license L ON L.customer_id = C.customer_id 
				WHERE C.deleted = '0' 
				AND L.deleted = '0' 
				AND L.lic_type_id = 14 
				AND L.subtype_id = 1 
				AND L.parent_id <> 0 
				AND L.expire_date >= '{0}' 
				AND C.customer_id = '{1}' 
				ORDER BY L.expire_date DESC 
				LIMIT 1";

		/// <summary>
		/// Type 1 licences with parent_id 0; the text is the same as
		/// SelectContentLicenceCvdlSecondaryLegacy, so both return the same row.
		/// </summary>
		public static string SelectContentLicenceCvdlPrimaryLegacy = @"
				SELECT C.customer_id, L.expire_date, L.lic_key, C.office_id, L.type 
				FROM cv_customer C 
				JOIN cv_license L ON L.customer_id = C.customer_id 
				WHERE C.deleted = '0' 
				AND L.deleted = '0' 
				AND L.lic_type_id = '1' 
				AND L.expire_date >= '{0}' 
				AND L.parent_id = 0 
				AND C.customer_id = '{1}' 
				ORDER BY L.expire_date DESC 
				LIMIT 1";

		/// <summary>
		/// Type 14, subtype 2, with a parent.
		/// </summary>
		public static string SelectContentLicenceCvdlSecondary = @"
				SELECT C.customer_id, L.expire_date, L.lic_key, C.office_id, L.type, L.name 
				FROM cv_customer C 
				JOIN cv_license L ON L.customer_id = C.customer_id 
				WHERE C.deleted = '0' 
				AND L.deleted = '0' 
				AND L.lic_type_id = 14 
				AND L.subtype_id = 2 
				AND L.parent_id <> 0 
				AND L.expire_date >= '{0}' 
				AND C.customer_id = '{1}' 
				ORDER BY L.expire_date DESC 
				LIMIT 1";

		public static string SelectContentLicenceCvdlSecondaryLegacy = @"
				SELECT C.customer_id, L.expire_date, L.lic_key, C.office_id, L.type 
				FROM cv_customer C 
				JOIN cv_license L ON L.customer_id = C.customer_id 
				WHERE C.deleted = '0' 
				AND L.deleted = '0' 
				AND L.lic_type_id = '1' 
				AND L.expire_date >= '{0}' 
				AND L.parent_id = 0 
				AND C.customer_id = '{1}' 
				ORDER BY L.expire_date DESC 
				LIMIT 1";

		/// <summary>
		/// Type 4 licences that have a parent, with any subtype.
		/// </summary>
		public static string SelectContentLicenceDiscovery = @"
				SELECT C.customer_id, L.expire_date, L.lic_key, C.office_id, L.type, L.name 
				FROM cv_customer C 
				JOIN cv_license L ON L.customer_id = C.customer_id 
				WHERE C.deleted = '0' 
				AND L.deleted = '0' 
				AND L.lic_type_id = 4 
				AND L.parent_id <> 0 
				AND L.expire_date >= '{0}' 
				AND C.customer_id = '{1}' 
				ORDER BY L.expire_date DESC 
				LIMIT 1;
				";

		/// <summary>
		/// Type 4 licences with parent_id 0, without the name column.
		/// </summary>
		public static string SelectContentLicenceDiscoveryLegacy = @"
				SELECT C.customer_id, L.expire_date, L.lic_key, C.office_id, L.type 
				FROM cv_customer C 
				JOIN cv_license L ON L.customer_id = C.customer_id 
				WHERE C.deleted = '0' 
				AND L.deleted = '0' 
				AND L.lic_type_id = '4' 
				AND L.expire_date >= '{0}' 
				AND L.parent_id = 0 
				AND C.customer_id = '{1}' 
				ORDER BY L.expire_date DESC 
				LIMIT 1;
				";


    }
}
