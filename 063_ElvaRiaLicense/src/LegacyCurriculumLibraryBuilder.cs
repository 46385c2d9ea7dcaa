using System;
using System.Collections.Generic;
using System.Linq;


namespace ElvaRia.License
{
	/// <summary>
	/// Grants the library bound to the customer's office without reading any licence record.
	/// </summary>
	class LegacyCurriculumLibraryBuilder : IContentLicenseBuilder
	{
		/// <summary>
		/// The legacy curriculum library does not check license status.
		/// It simply returns the library mapped to the customer's office, marked as licensed.
		/// This is the legacy way of checking license status.
		/// </summary>
		/// <param name="customId"></param>
		/// <returns></returns>
		public ContentLicense[] Build(int customId)
		{
			// Replaces the process-wide DbAccess factory before opening the connection. Other
			// builders rely on this too.
			DbAccess.Factory = new WSDbAcessFactory();
			using (var db = (WSDbAccess)DbAccess.Factory.Create())
			{
				var list = new List<ContentLicense>();

				// we expect only one result, but will take the first one if more than one.
				db.Sql = string.Format(@"
					SELECT c.customer_id, c.office_id 
					FROM cv_customer c 
					WHERE c.deleted='0' 
					AND c.customer_id='{0}' 
					LIMIT 1;", customId);

				using (var result = db.Query())
				{
					// LIMIT 1 means the loop runs at most once. A deleted or unknown customer, or
					// an office with no binding, gives an empty array.
					while (result.Read())
					{
						var _customerId = result.GetValueOrDefault<int>("customer_id");
						string _libraryName = null;
						// A missing office defaults to AU.
						var officeId = result.GetValueOrDefault<CountryOfficeCode>("office_id", CountryOfficeCode.AU);
						var binding = NameBindings.FirstOrDefault(b => b.OfficeId == officeId);
						if (binding != null)
						{
							_libraryName = binding.LibraryName;
							var _license = string.Empty;
							var _isTrial = false;
							var _isLicensed = true;
							// DateTime.MinValue marks "no expiry" here, even though IsLicensed is
							// true.
							var _expireDate = DateTime.MinValue;

							var licence = new ContentLicense
							{
								CustomerId = _customerId,
								LibraryName = _libraryName,
								License = _license,
								IsTrial = _isTrial,
								IsLicensed = _isLicensed,
								ExpireDate = _expireDate
							};

							list.Add(licence);

							break;
						}

					} // end while
				}

				return list.ToArray();

			}

		}

		public List<OfficeToLibraryBinding> NameBindings { get; protected set; }

		/// <summary>
		/// Binding order matters, because the first binding for an office wins.
		/// </summary>
		public LegacyCurriculumLibraryBuilder(params OfficeToLibraryBinding[] bindings)
		{
			NameBindings = new List<OfficeToLibraryBinding>();
			foreach (var b in bindings)
			{
				NameBindings.Add(b);
			}
		}

	}
}
