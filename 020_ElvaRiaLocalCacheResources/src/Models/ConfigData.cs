namespace ElvaRia.LocalCache.Resources.Models
{
    /// <summary>
    /// This is the shape of the JSON held, encrypted, in the text resource. Renaming a property
    /// breaks matching with that JSON unless the JSON is changed too.
    /// </summary>
    public class ConfigData
    {
        /// <summary>
        /// Gets or sets the Client Id.
        /// </summary>
        public string ClientId
        {
            // This and every property below stay null when the JSON omits them.
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the Client Secret.
        /// </summary>
        public string ClientSecret
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the Client Credentials Client Id.
        /// </summary>
        public string ClientCredentialsClientId
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the Client Credentials Client Secret.
        /// </summary>
        public string ClientCredentialsClientSecret
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the Client Id Online.
        /// </summary>
        public string ClientIdOnline
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the Client Secret Online.
        /// </summary>
        public string ClientSecretOnline
        {
            get;
            set;
        }

        /// <summary>
        /// Gets or sets the SSL Cert password.
        /// </summary>
        public string SslCertPassword
        {
            get;
            set;
        }
    }
}
