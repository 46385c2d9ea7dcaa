/*
 * XML-serializable named list of id/value entries, each stamped with its creation time, written as
 * a dictionaryList root with attributes and an items/item array.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ElvaRia.Upload.Components.Data
{
    #region DictionaryListXml

    [Serializable()]
    [XmlRoot("dictionaryList")]
    public class DictionaryListXml
    {
        [Serializable()]
        [XmlRoot("item")]
        public class DictionaryListItemXml
        {
            [XmlAttribute("id")]
            public int Id { get; set; }
            [XmlAttribute("value")]
            public string Value { get; set; }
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
        public List<DictionaryListItemXml> Items { get; set; }

        /// <summary>
        /// XmlSerializer runs this constructor first, so Items is never null and TimeCreated
        /// defaults to the current UTC time, replaced when the XML carries a "created" attribute;
        /// TimeModified stays at its default until set.
        /// </summary>
        public DictionaryListXml()
        {
            Items = new List<DictionaryListItemXml>();
            TimeCreated = DateTime.UtcNow;
        }
    }

    #endregion
}
