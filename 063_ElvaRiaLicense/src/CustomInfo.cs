/*
 * Holds a customer's identity and address details. Key, school, state, country, suburb, postcode
 * and institution travel both as WCF data members and as attributes of the customer XML element.
 * Id and the postal and shipping address lines have no such attributes, so they stay out of both
 * the service contract and the licence file.
 */
using System.Data.SqlClient;
using System.Runtime.Serialization;
using System.Xml.Linq;
using System.Xml.Serialization;
using ElvaRia.XSerialization;


namespace ElvaRia.License
{
    [DataContract]
    [XSerializable("customer", NamespaceUri = "urn:elvaria-com-au:license")]
    public class CustomInfo
    {
        /// <summary>
        /// The online licence builder passes this value to its remote licence lookup.
        /// </summary>
        public int Id { get; set; }

        [DataMember]
        [XAttribute("key")]
        public string Key   { get; set; }

        [DataMember]
        [XAttribute("school")]
        public string SchoolName { get; set; }

        [DataMember]
        [XAttribute("state")]
        public string State { get; set; }

        [DataMember]
        [XAttribute("country")]
        public CountryOfficeCode Country { get; set; }

        public string Address1 { get; set; }
        public string Address2 { get; set; }

        [DataMember]
        [XAttribute("suburb")]
        public string Suburb   { get; set; }

        [DataMember]
        [XAttribute("postcode")]
        public string Postcode { get; set; }



        public string ShipAddress1 { get; set; }
        public string ShipAddress2 { get; set; }
        public string ShipSuburb   { get; set; }
        public string ShipPostcode { get; set; }

        [DataMember]
        [XAttribute("institution")]
        public string Institution { get; set; }
    }
}
