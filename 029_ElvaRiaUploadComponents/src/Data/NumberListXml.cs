/*
 * XML-serializable named list of long values, each with its creation time, written as a numberList
 * root with an items/item array.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ElvaRia.Upload.Components.Data
{
    #region NumberListXml

    [Serializable()]
    [XmlRoot("numberList")]
    public class NumberListXml
    {
        [Serializable()]
        [XmlRoot("item")]
        public class NumberListItemXml
        {
            /// <summary>
            /// A long value, so numbers outside the int range round-trip.
            /// </summary>
            [XmlAttribute("value")]
            public long Value { get; set; }

            [XmlAttribute("created")]
            public DateTime CreationTime { get; set; }
        }

        [XmlAttribute("id")]
        public Guid Id { get; set; }
        [XmlAttribute("name")]
        public string Name { get; set; }
        [XmlAttribute("created")]
        public DateTime TimeCreated { get; set; }
        [XmlAttribute("modified")]
        public DateTime TimeModified { get; set; }

        [XmlArray("items")]
        [XmlArrayItem("item")]
        public List<NumberListItemXml> Numbers { get; set; }

        /// <summary>
        /// XmlSerializer calls this before reading attributes, so Numbers is non-null even for XML
        /// with no items element, and TimeCreated keeps the current UTC time unless a "created"
        /// attribute overrides it.
        /// </summary>
        public NumberListXml()
        {
            Numbers = new List<NumberListItemXml>();
            TimeCreated = DateTime.UtcNow;
        }
    }

    #endregion
}
