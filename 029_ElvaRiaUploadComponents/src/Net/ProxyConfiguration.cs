/*
 * Defines XML-serializable proxy settings: whether to use a proxy, either through an automatic
 * configuration script or a manual proxy server, plus an optional credential. XmlSerializer maps
 * the flags and scalar values to XML attributes and the nested objects to child elements. Each
 * parameterless constructor sets the values a member keeps when its attribute or element is absent
 * from the XML.
 */
using System.Xml.Serialization;

namespace ElvaRia.Upload.Components.Net
{
    [XmlRootAttribute("ProxyConfiguration")]
    public class ProxyConfiguration
    {
        /// <summary>
        /// By default no proxy is used and the default credential is preferred; the nested settings
        /// stay null until read or assigned, so callers must check them before use.
        /// </summary>
        public ProxyConfiguration()
        {
            UseProxy = false;
            UseAutoConfiguredScript = false;
            UseDefaultCredential = true;
            AutomaticConfigurationScriptInfo = null;
            ManualProxy = null;
            LibraryCredential = null;
        }

        [XmlAttribute("UseProxy")]
        public bool UseProxy { get; set; }

        /// <summary>
        /// Serialized under the attribute name UseAutoScript, not the property name.
        /// </summary>
        [XmlAttribute("UseAutoScript")]
        public bool UseAutoConfiguredScript { get; set; }

        [XmlAttribute("UseDefaultCredential")]
        public bool UseDefaultCredential { get; set; }

        [XmlElement("AutomaticConfigurationScript")]
        public AutomaticConfigurationScriptInfo AutomaticConfigurationScriptInfo { get; set; }

        [XmlElement("ManualProxy")]
        public ProxyServerInfo ManualProxy { get; set; }

        /// <summary>
        /// Serialized as a PlainCredential element even though the property is named
        /// LibraryCredential.
        /// </summary>
        [XmlElementAttribute("PlainCredential")]
        public PlainCredential LibraryCredential { get; set; }
    }

    [XmlRootAttribute("AutomaticConfigurationScript")]
    public class AutomaticConfigurationScriptInfo
    {
        private const string DEFAULT_DOMAIN_URL = "http://www.videolibrary.example/";

        /// <summary>
        /// Starts with an empty script path and DomainUrl set to the built-in default constant.
        /// </summary>
        public AutomaticConfigurationScriptInfo()
        {
            BypassOnLocal = false;
            ScriptPath = string.Empty;
            DomainUrl = DEFAULT_DOMAIN_URL;
        }

        [XmlAttribute("BypassOnLocal")]
        public bool BypassOnLocal { get; set; }

        [XmlAttribute("ScriptPath")]
        public string ScriptPath { get; set; }

        [XmlAttribute("DomainUrl")]
        public string DomainUrl { get; set; }
    }

    [XmlRootAttribute("ProxyServerInfo")]
    public class ProxyServerInfo
    {
        /// <summary>
        /// An empty Address and Port 0 are the defaults for an unset manual proxy.
        /// </summary>
        public ProxyServerInfo()
        {
            BypassOnLocal = false;
            Address = string.Empty;
            Port = 0;
        }

        [XmlAttribute("BypassOnLocal")]
        public bool BypassOnLocal { get; set; }

        [XmlAttribute("Address")]
        public string Address { get; set; }

        [XmlAttribute("Port")]
        public int Port { get; set; }
    }

    [XmlRootAttribute("PlainCredential")]
    public class PlainCredential
    {
        /// <summary>
        /// Domain, user name and password default to empty strings and are each serialized as XML
        /// attributes.
        /// </summary>
        public PlainCredential()
        {
            Domain = string.Empty;
            UserName = string.Empty;
            Password = string.Empty;
        }

        [XmlAttribute("Domain")]
        public string Domain { get; set; }

        [XmlAttribute("UserName")]
        public string UserName { get; set; }

        [XmlAttribute("Password")]
        public string Password { get; set; }
    }
}
