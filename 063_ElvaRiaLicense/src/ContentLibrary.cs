/*
 * Describes a content library by name, title and item codes, carried both as a WCF data contract
 * and as XML: name and title become attributes and each item code becomes a "v" element.
 */
using System;
using System.Runtime.Serialization;
using ElvaRia.XSerialization;

namespace ElvaRia.License
{
    [DataContract]
    [XSerializable("contentLibrary", NamespaceUri = "urn:elvaria-com-au:license")]
    public class ContentLibrary
    {
        [DataMember]
        [XAttribute("name")]
        public string Name { get; set; }

        [DataMember]
        [XAttribute("title")]
        public string Title { get; set; }

        [DataMember]
        [XArray]
        [XArrayItem(Name="v", Type=typeof(string))]
        public string[] ItemCodes { get; set; }
    }
}
