/*
 * Asks a remote store API for the users linked to a customer id. When the XML reply is valid and
 * lists users, it returns one permanent MediaStore product licence holding the first user's
 * credentials in encrypted form. Build composes the request URL, GetHtmlPage fetches the raw body,
 * and Build parses it with XmlDocument.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.IO;
using System.Net;
using System.Xml;
using System.Xml.Linq;

namespace ElvaRia.License
{
    public class CynoBexStoreBuilder : IProductLicenseBuilder
    {

        public ProductLicense[] Build(CustomInfo ci)
        {
            string mediaStoreApiKey = "YOUR_MEDIASTORE_API_KEY";

            string mediaStoreApiVer = "1.1";

            string format = "xml";

            string apiUrl = string.Format(@"https://mediastore.example/Api/{0}/Customer/GetUsers?ApiKey={1}&CustomerCrmId={2}&Format={3}", mediaStoreApiVer, mediaStoreApiKey, ci.Id, format);

            List<ProductLicense> products = new List<ProductLicense>();

            XmlDocument xmlResult = new XmlDocument();
            // With no resolver set, the parser does not fetch external DTDs or entities referenced
            // by the reply.
            xmlResult.XmlResolver = null;

            xmlResult.LoadXml(GetHtmlPage(apiUrl));

            // Only the exact lowercase text true counts as valid. If the reply lacks an IsValid or
            // Users element, Item(0) returns null and the property access throws.
            bool isValid = xmlResult.GetElementsByTagName("IsValid").Item(0).InnerText == "true";
            XmlNode users = xmlResult.GetElementsByTagName("Users").Item(0);

            if (isValid == true && false == string.IsNullOrEmpty(users.InnerText))
            {
                ProductLicense product = new ProductLicense();
                product.CustomerId = ci.Id;
                product.ExpireDate = DateTime.MinValue;
                product.IsLicensed = true;
                product.IsTrial = false;
                product.Product = "MediaStore";

                // Only the first Email and Password elements in the reply are used, wherever they
                // sit in the document.
                string mediaStoreUsername = xmlResult.GetElementsByTagName("Email").Item(0).InnerText;
                string mediaStorePassword = xmlResult.GetElementsByTagName("Password").Item(0).InnerText;

                XElement licence = new XElement("licence",
                    new XAttribute("username", mediaStoreUsername),
                    new XAttribute("password", mediaStorePassword));

                // The licence element is serialised without indentation before encryption, giving
                // a single-line element that carries username and password attributes.
                product.License = Encryption.Encrypt(licence.ToString(SaveOptions.DisableFormatting));
                products.Add(product);
            }

            return products.ToArray();      
        }

        /// <summary>
        /// Sends a request to the given URL and returns the whole response body as text. Network
        /// failures and error statuses propagate as exceptions.
        /// </summary>
        private string GetHtmlPage(string strURL)
        {
            string strResult;
            WebResponse objResponse;
            WebRequest objRequest = System.Net.WebRequest.Create(strURL);
            objResponse = objRequest.GetResponse();

            using (StreamReader sr = new StreamReader(objResponse.GetResponseStream()))
            {
                strResult = sr.ReadToEnd();
                sr.Close();
            }

            return strResult;
        }
    }
}
