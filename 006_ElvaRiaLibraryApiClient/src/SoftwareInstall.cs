/*
 * Describes one installed copy of a product: CRM and customer ids, version, licence key, trial
 * flag, country, IP address and OS version.
 */
using System;

namespace ElvaRia.Library.Api.Client
{
    public class SoftwareInstall
    {
        #region Public Properties

        public int CrmId { get; set; }

        public Guid CustomerId { get; set; }

        /// <summary>
        /// Plain text rather than a System.Version, so no parsing happens here.
        /// </summary>
        public string Version { get; set; }

        public Product Product { get; set; } 

        public string LicenceKey { get; set; }

        public bool Trial { get; set; }

        /// <summary>
        /// Gets or sets the country code.
        /// </summary>
        public string CountryCode { get; set; }

        public string IpAddress { get; set; }

        public string OsVersion { get; set; }

        #endregion Public Properties
    }
}
