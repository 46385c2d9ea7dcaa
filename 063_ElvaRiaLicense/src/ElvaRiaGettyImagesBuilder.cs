/*
 * Returns a customer's content licence, trying a Curriculum+ Secondary licence first and, if none
 * comes back, a GETTY_IMAGES licence of the subtype given to the constructor. Both lookups use
 * SelectContentLicence with DateTime.MinValue as the expiry bound, so expired rows are returned
 * and IsLicensed is set against today's date at query time. A row whose office has no binding is
 * still kept, with LibraryName left unset.
 */
using System;
using System.Collections.Generic;

namespace ElvaRia.License
{
	class ElvaRiaGettyImagesBuilder : IContentLicenseBuilder
	{
		int licenceSubtype;
		List<OfficeToLibraryBinding> nameBindings;
		ContentLicense[] IContentLicenseBuilder.Build(int customerId)
		{
			List<ContentLicense> contentLicenses = null;
			contentLicenses = GetContentLicences(customerId, ContentLicences.CURRICULUM_LIBRARY_PLUS_SECONDARY,
				ContentLicences.LICENCE_SUB_TYPE_SECONDARY);

			if (contentLicenses.Count <= 0)
			{
				contentLicenses = GetContentLicences(customerId, ContentLicences.GETTY_IMAGES,
					licenceSubtype);				
			}

			return contentLicenses.ToArray();
		}

		public ElvaRiaGettyImagesBuilder(int licenceSubtype, params OfficeToLibraryBinding[] bindings)
		{
			this.licenceSubtype = licenceSubtype;
			this.nameBindings = new List<OfficeToLibraryBinding>(bindings);
		}

		List<ContentLicense> GetContentLicences(int customerId, int licenceType, int licenceSubType)
		{
			var list = new List<ContentLicense>();
			// DbAccess.Factory is not assigned in this class, so the query uses whichever factory
			// was set last, and one must already have been set.
			using (var db = (WSDbAccess)DbAccess.Factory.Create())
			{
				var whenToday = DateTime.MinValue.ToString("yyyy-M-d");
				var today = DateTime.Today;
				db.Sql = string.Format(ContentLicenseBuilderSqls.SelectContentLicence, whenToday, customerId, licenceType, licenceSubType);
				using (var result = db.Query())
				{
					while (result.Read())
					{
						var licence = new ContentLicense();
						licence.CustomerId = result.GetValueOrDefault<int>("customer_id");
						var officeId = (CountryOfficeCode)result.GetValueOrDefault<int>("office_id", (int)CountryOfficeCode.AU);
						// Find returns the first binding for the office, so if offices are
						// duplicated, the earlier constructor argument wins.
						OfficeToLibraryBinding binding = nameBindings.Find(x => x.OfficeId == officeId);
						if (binding != null)
							licence.LibraryName = binding.LibraryName;
						licence.License = result.GetValueOrDefault<string>("lic_key", "");
						var licenceType1 = result.GetValueOrDefault<string>("type", "Trial");
						if ("Trial" == licenceType1)
						{
							licence.IsTrial = true;
						}
						else
						{
							licence.IsTrial = false;
						}

						licence.ExpireDate = result.GetValueOrDefault<DateTime>("expire_date", DateTime.MaxValue);
						if (licence.ExpireDate >= today)
						{
							licence.IsLicensed = true;
						}
						else
						{
							licence.IsLicensed = false;
						}

						list.Add(licence);
					}
					result.Close();
				}
			}

			return list;
		}

	}
}
