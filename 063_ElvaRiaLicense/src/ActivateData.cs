/*
 * Represents a licence bundle that is serialized to and from XML through XSerializer and sealed
 * with a checksum. The bundle holds customer details, product and content licences, content
 * libraries and options. ToXElement serializes the object, hashes a flattened text form of the
 * root's descendants and writes that hash into a checksum attribute on the root. LoadFromXElement
 * rebuilds the same text form from incoming XML, compares the hashes and deserializes only when
 * they match. Both directions depend on GetContentString and ComputeMD5Hash staying unchanged, or
 * files written earlier stop loading.
 */
using System;
using System.Data;
using System.Data.SqlClient;
using System.Linq;
using System.Text;
using System.Xml.Linq;
using System.Xml.Serialization;
using System.Security.Cryptography;
using ElvaRia.ServiceModel;
using ElvaRia.XSerialization;

namespace ElvaRia.License
{
    [XSerializable("licenses", NamespaceUri = "urn:elvaria-com-au:license")]
    public class ActivateData
    {
        [XElement("custom")]
        public CustomInfo CustomInfo { get; set; }

        [XArray(Name="productLicences")]
        [XArrayItem(Name="product", Type=typeof(ProductLicense))]
        public ProductLicense[] ProductLicenses { get; set; }

        [XArray(Name="contentLicences")]
        [XArrayItem(Name="content", Type=typeof(ContentLicense))]
        public ContentLicense[] ContentLicenses { get; set; }

        [XArray(Name="contentLibraries")]
        [XArrayItem(Name="library", Type=typeof(ContentLibrary))]
        public ContentLibrary[] ContentLibraries { get; set; }

        /// <summary>
        /// Initialised to a default instance, so Options is non-null on a new object unless a
        /// caller assigns null.
        /// </summary>
        private ActivateDataOptions _options = new ActivateDataOptions();
        [XElement("opitons")]
        public ActivateDataOptions Options
        {
            get { return _options; }
            set { _options = value; }
        }

        /// <summary>
        /// Flattens every element below the root into one string, in document order. For each
        /// descendant, each non-namespace attribute adds its name plus its trimmed value, and a
        /// leaf element adds its expanded name plus its trimmed text. Example: &lt;product
        /// licence=" x "/&gt; adds "licencex" then "{namespace}product". The root itself is
        /// skipped, so its checksum attribute never feeds the hash.
        /// </summary>
        private static string GetContentString(XElement element)
        {
            var content = new StringBuilder();
            foreach (var e  in element.Descendants())
            {
                foreach (var att in e.Attributes())
                {
                    if (!att.IsNamespaceDeclaration)
                        content.Append(att.Name.ToString() + att.Value.Trim());
                }
                
                if (!e.HasElements)
                {
                    content.Append(e.Name.ToString() + e.Value.Trim());
                }
            }

            return content.ToString();
        }

        public static ActivateData LoadFromXElement(XElement element)
        {
            // A missing attribute casts to null, which never equals a computed hash, so the file
            // is rejected.
            var checksum = (string)element.Attribute("checksum");

            string content = GetContentString(element);

            var md5 = ComputeMD5Hash(content);
            // Ordinal, case-sensitive comparison, so the stored value must be in the uppercase hex
            // form that ComputeMD5Hash produces.
            if (md5 != checksum) throw new LicenseException("Invalid license file.");

            return (ActivateData)new XSerializer(typeof(ActivateData)).Deserialize(element);
        }

        public XElement ToXElement()
        {
            XSerializer serializer = new XSerializer(typeof(ActivateData));
            XElement doc = serializer.Serialize(this);

            string content = GetContentString(doc);
            var md5 = ComputeMD5Hash(content);

            // Set after hashing and placed on the root, which GetContentString skips, so a reader
            // recomputes the same hash.
            doc.SetAttributeValue("checksum", md5);

            return doc;
        }

        private static string ComputeMD5Hash(string content)
        {
            using (var provider = new MD5CryptoServiceProvider())
            {
                // Hashes the UTF-16 little-endian bytes of the text and returns 32 uppercase hex
                // digits, with BitConverter's dashes removed.
                return BitConverter.ToString(provider.ComputeHash(Encoding.Unicode.GetBytes(content))).Replace("-", string.Empty);
            }
        }
    }
}
