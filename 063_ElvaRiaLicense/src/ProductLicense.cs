/*
 * Describes one product licence for a customer: product name, licence string, licensed and trial
 * flags, and expiry. It is exchanged both as a WCF data contract and as an XML element.
 */
using System;
using System.Runtime.Serialization;
using ElvaRia.XSerialization;

namespace ElvaRia.License
{
    [DataContract]
    [XSerializable("productLicense", NamespaceUri = "urn:elvaria-com-au:license")]
    public class ProductLicense
    {
        /// <summary>
        /// Unlike ContentLicense.CustomerId, this is a data member, so it crosses the service. It
        /// has no XML attribute, though, so it is not written to the licence file.
        /// </summary>
        [DataMember]
        public int CustomerId { get; set; }

        [DataMember]
        [XAttribute("product")]
        public string Product { get; set; }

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
