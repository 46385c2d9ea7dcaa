using System;
using System.Xml.Serialization;

namespace ElvaRia.Library.Components
{
    /// <summary>
    /// Represents an online URL.
    /// </summary>
    [Serializable()]
    [XmlRoot("ssoUrl")]
    public class OnlineUrl
    {
        /// <summary>
        /// Serialized as an attribute; OnlineUrlSources lists the Local and Online values.
        /// </summary>
        [XmlAttribute("source")]
        public string Source { get; set; }

        [XmlAttribute("url")]
        public string Url { get; set; }
    }

    /// <summary>
    /// Represents a OnlineUrl source.
    /// </summary>
    public class OnlineUrlSources {
        /// <summary>
        /// Local
        /// </summary>
        public const string LOCAL = "Local";
        /// <summary>
        /// Online
        /// </summary>
        public const string ONLINE = "Online";
    }
}
