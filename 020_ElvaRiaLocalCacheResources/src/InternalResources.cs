using ElvaRia.LocalCache.Resources.Helper;
using ElvaRia.LocalCache.Resources.Internal;
using ElvaRia.LocalCache.Resources.Models;
using Newtonsoft.Json;
using System;

namespace ElvaRia.LocalCache.Resources
{
    /// <summary>
    /// Provides all the internal resources needed for internal functionalities.
    /// </summary>
    public class InternalResources
    {
        private static ConfigData _configData;

        /// <summary>
        /// Gets the <see cref="ConfigData"/> instance, loading it on first use.
        /// </summary>
        private static ConfigData GetConfigData()
        {
            // Once loaded, the deserialised data is kept for the life of the process. A failed
            // load throws and stores nothing, so the next call tries again from the start.
            if (_configData != null)
            {
                return _configData;
            }

            EmbeddedData embeddedData = ResourceHelper.GetEmbeddedData(Constants.TextResourceName);
            if (embeddedData == null)
            {
                throw new ArgumentNullException($"Failed to get embedded resource from {Constants.TextResourceName}.");
            }

            // AESDecrypt returns null when decryption fails, for example with a wrong key or
            // vector. That is why this null-or-blank check also catches those failures.
            string resource = EncryptionProvider.AESDecrypt(embeddedData.Data, embeddedData.Key, embeddedData.Vector);
            if (string.IsNullOrWhiteSpace(resource))
            {
                throw new ArgumentNullException($"Failed to decrypt the config data from {Constants.TextResourceName}.");
            }

            // JSON property names are matched to ConfigData properties. Any field missing from the
            // JSON is left null in the result.
            _configData = JsonConvert.DeserializeObject<ConfigData>(resource);

            return _configData;
        }

        /// <summary>
        /// Gets the Client Id.
        /// </summary>
        public static string ClientId
        {
            // Each of these properties triggers the first load if it has not happened yet. Any of
            // them can therefore throw the load exceptions.
            get { return GetConfigData().ClientId; }
        }

        /// <summary>
        /// Gets the Client Secret.
        /// </summary>
        public static string ClientSecret
        {
            get { return GetConfigData().ClientSecret; }
        }

        /// <summary>
        /// Gets the Client Credentials Client Id.
        /// </summary>
        public static string ClientCredentialsClientId
        {
            get { return GetConfigData().ClientCredentialsClientId; }
        }

        /// <summary>
        /// Gets the Client Credentials Client Secret.
        /// </summary>
        public static string ClientCredentialsClientSecret
        {
            get { return GetConfigData().ClientCredentialsClientSecret; }
        }

        /// <summary>
        /// Gets the Client Id Online.
        /// </summary>
        public static string ClientIdOnline
        {
            get { return GetConfigData().ClientIdOnline; }
        }

        /// <summary>
        /// Gets the Client Secret Online.
        /// </summary>
        public static string ClientSecretOnline
        {
            get { return GetConfigData().ClientSecretOnline; }
        }

        /// <summary>
        /// Gets the SSL Cert password.
        /// </summary>
        public static string SslCertPassword
        {
            // SslCertificate needs this password to open the decrypted certificate.
            get { return GetConfigData().SslCertPassword; }
        }
    }
}
