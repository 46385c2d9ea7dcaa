using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ElvaRia.Library.Components.Client.Models
{
    /// <summary>
    /// File form of a StringList: its id, name, times and items (value, validity, creation time).
    /// </summary>
    [Serializable]
    [XmlRoot("stringList")]
    public class StringListXml
    {
        [XmlAttribute("id")]
        public Guid Id { get; set; }

        [XmlAttribute("name")]
        public string Name { get; set; }

        [XmlAttribute("timeCreated")]
        public DateTime TimeCreated { get; set; }

        [XmlAttribute("timeModified")]
        public DateTime TimeModified { get; set; }

        [XmlArray("items")]
        [XmlArrayItem("item")]
        public List<StringListItemXml> Items { get; set; } = new List<StringListItemXml>();

        [Serializable]
        public class StringListItemXml
        {
            [XmlAttribute("creationTime")]
            public DateTime CreationTime { get; set; }

            [XmlAttribute("value")]
            public string Value { get; set; }

            [XmlAttribute("valid")]
            public bool Valid { get; set; }
        }
    }
}
