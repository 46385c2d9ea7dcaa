/*
 * A downloadable record, serialized by data contract and also by XmlSerializer under the root
 * recordContent. The two serializers see different fields: XML writes size, categoryName,
 * remoteId, itemCode, title, description and series as attributes, writes RequestTime,
 * ProductType, Status and Message as child elements by default, and skips every XmlIgnore member;
 * the data contract covers all of them.
 */
using System;
using System.Collections.Generic;
using System.Xml.Serialization;

namespace ElvaRia.Library.DownloadService
{
    [XmlRoot("recordContent")]
    [System.Runtime.Serialization.DataContract]
    public class RecordContent
    {
        [XmlIgnore]
        [System.Runtime.Serialization.DataMember]
        public bool Exists { get; set; }

        [System.Runtime.Serialization.DataMember]
        [XmlAttribute("size")]
        public long Size { get; set; }

        [System.Runtime.Serialization.DataMember]
        [XmlAttribute("categoryName")]
        public string CategoryName { get; set; }

        [System.Runtime.Serialization.DataMember]
        [XmlAttribute("remoteId")]
        public string RemoteId { get; set; }

        [XmlIgnore]
        [System.Runtime.Serialization.DataMember]
        public string WorkingId { get; set; }

        [System.Runtime.Serialization.DataMember]
        [XmlIgnore]
        public int LocalId { get; set; }

        [System.Runtime.Serialization.DataMember]
        [XmlAttribute("itemCode")]
        public string ItemCode { get; set; }

        [System.Runtime.Serialization.DataMember]
        [XmlAttribute("title")]
        public string Title { get; set; }

        [System.Runtime.Serialization.DataMember]
        [XmlAttribute("description")]
        public string Description { get; set; }

        [System.Runtime.Serialization.DataMember]
        [XmlAttribute("series")]
        public string SeriesName { get; set; }

        /// <summary>
        /// Without XmlIgnore the XmlSerializer could not handle this Uri, which lacks a
        /// parameterless constructor.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        [XmlIgnore]
        public Uri CoverImageUri { get; set; }

        [System.Runtime.Serialization.DataMember]
        [XmlIgnore]
        public Person Requester { get; set; }

        [System.Runtime.Serialization.DataMember]
        public DateTime RequestTime { get; set; }

        /// <summary>
        /// Plain int holding a ProductTypes value, e.g. 2 for Exchange; nothing here keeps it
        /// within 0 to 3.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        public int ProductType { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string Status { get; set; }

        [System.Runtime.Serialization.DataMember]
        [XmlIgnore]
        public Uri OnlineVideoUri { get; set; }

        [System.Runtime.Serialization.DataMember]
        [XmlIgnore]
        public string TrackingCode { get; set; }

        [System.Runtime.Serialization.DataMember]
        [XmlIgnore]
        public bool IsDownloading { get; set; }

        /// <summary>
        /// Null unless set, since the class has no constructor that creates the list.
        /// </summary>
        [System.Runtime.Serialization.DataMember]
        [XmlIgnore]
        public List<TransactionDetails> Transactions { get; set; }

        [System.Runtime.Serialization.DataMember]
        public string Message
        { get; set; }
    }
}
