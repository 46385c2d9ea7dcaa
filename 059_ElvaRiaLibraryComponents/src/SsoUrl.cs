/*
 * XmlSerializer shape for an ssoUrl element holding an availability flag and a URL as attributes.
 */
using System;
using System.Xml.Serialization;

namespace ElvaRia.Library.Components
{
    /// <summary>
    /// Represents a sso URL.
    /// </summary>
    [Serializable()]
    [XmlRoot("ssoUrl")]
    public class SsoUrl
    {
        [XmlAttribute("available")]
        public bool Available { get; set; }

        [XmlAttribute("url")]
        public string Url { get; set; }
    }
}
