/*
 * Holds flags for an ActivateData bundle, written under its own XML element; LicenseAllContent
 * starts as true when it is not set.
 */
using ElvaRia.XSerialization;

namespace ElvaRia.License
{
    [XSerializable("options", NamespaceUri = "urn:elvaria-com-au:license")]
    public class ActivateDataOptions
    {
        private bool _licenseAllContent = true;

        public bool LicenseAllContent
        {
            get { return _licenseAllContent; }
            set { _licenseAllContent = value; }
        }
    }
}
