/*
 * Records one customer's licence to a content library: library name, licence string, licensed and
 * trial flags, and expiry. It is exchanged both as a WCF data contract and as an XML element in
 * the licence namespace.
 */
using System;
using System.ServiceModel;
using System.Runtime.Serialization;
using ElvaRia.XSerialization;

namespace ElvaRia.License
{
    [DataContract]
    [XSerializable("contentLicence", NamespaceUri = "urn:elvaria-com-au:license")]
    public class ContentLicense
    {
        
        /// <summary>
        /// Has neither DataMember nor XAttribute, so it is left out of both the service contract
        /// and the licence XML.
        /// </summary>
        public int CustomerId { get; set; }

        [DataMember]
        [XAttribute("name")]
        public string LibraryName { get; set; }

        [DataMember]
        [XAttribute("licence")]
        public string License { get; set; }

        [DataMember]
        [XAttribute("isLicensed")]
        public bool IsLicensed { get; set; }

        [DataMember]
        [XAttribute("isTrial")]
        public bool IsTrial { get; set; }

        [DataMember]
        [XAttribute("expires")]
        public DateTime ExpireDate { get; set; }

    }
}
