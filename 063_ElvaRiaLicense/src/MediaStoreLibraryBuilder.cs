/*
 * Decides whether a customer gets a media store content licence by calling the remote media store
 * API for that customer. It reads the XML reply. When the reply reports a valid customer with
 * users, it loads the customer record to choose a country-specific library name. It then returns a
 * single licence that is licensed and not a trial. In every other case it returns an empty array.
 */
using System;
using System.Data.SqlClient;
using System.Xml;

namespace ElvaRia.License
{
    class MediaStoreLibraryBuilder : IContentLicenseBuilder
    {
        public ContentLicense[] Build(int customId)
        {
            const string apiKey = "YOUR_API_KEY";
            const string version = "1.1";
            const string format = "xml";

            string mediaStoreApiUrl = String.Format(
                "http://mediastore.example/Api/{0}/Customer/GetUsers?ApiKey={1}&CustomerCrmId={2}&Format={3}",
                version,
                apiKey,
                customId,
                format
            );

            XmlDocument result = new XmlDocument();

            // DTD processing is prohibited, so a reply carrying a DTD fails to load instead of
            // being expanded.
            using (XmlReader reader = XmlReader.Create(mediaStoreApiUrl, new XmlReaderSettings { DtdProcessing = DtdProcessing.Prohibit }))
            {
                result.Load(reader);
            }

            // Only the first IsValid element counts, and only its exact text "true" is valid, so
            // "True" or "1" count as invalid.
            bool isValid = result.GetElementsByTagName("IsValid").Item(0).InnerText == "true" ? true : false;
            XmlNode users = result.GetElementsByTagName("Users").Item(0);

            // A valid reply whose first Users element has no inner text yields no licence.
            if (isValid && !String.IsNullOrEmpty(users.InnerText))
            {
                CustomRepository repository = new CustomRepository();
                // The id is turned back into a key because GetCustomInfo looks customers up by
                // key; an unknown or deleted customer throws LicenseException here.
                CustomInfo customInfo = repository.GetCustomInfo(CustomKeyIdConverter.ToKey(customId));

                string libraryName;
                // CA and any other office fall to the AU library name.
                switch (customInfo.Country)
                {
                    case CountryOfficeCode.AU:
                        libraryName = "AU-MediaStore";
                        break;
                    case CountryOfficeCode.UK:
                        libraryName = "UK-MediaStore";
                        break;
                    case CountryOfficeCode.NZ:
                        libraryName = "NZ-MediaStore";
                        break;
                    default:
                        libraryName = "AU-MediaStore";
                        break;
                }

                // The licence carries no expiry date or licence string; it is always licensed and
                // never a trial.
                return new[]
                    {new ContentLicense{
                        CustomerId = customId,
                        IsLicensed = true,
                        IsTrial = false,
                        LibraryName = libraryName
                    }};
            }

            return new ContentLicense[0];
        }
    }
}
