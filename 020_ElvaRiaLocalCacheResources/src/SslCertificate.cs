using ElvaRia.LocalCache.Resources.Helper;
using ElvaRia.LocalCache.Resources.Models;
using System;
using System.Security.Cryptography.X509Certificates;

namespace ElvaRia.LocalCache.Resources
{
    /// <summary>
    /// Provides the access to the ElvaRia certificate.
    /// </summary>
    public static class SslCertificate
    {
        /// <summary>
        /// Gets a new <see cref="X509Certificate2"/> that represents the client's ElvaRia certificate.
        /// </summary>
        public static X509Certificate2 GetCertificate()
        {
            // Nothing is cached here, so every call reads and decrypts the resource again and
            // returns a new certificate instance.
            EmbeddedData embeddedData = ResourceHelper.GetEmbeddedData(Internal.Constants.NativeResourceName);
            if (embeddedData == null)
            {
                throw new ArgumentNullException($"Failed to get embedded resource from {Internal.Constants.NativeResourceName}.");
            }

            // Reading InternalResources.SslCertPassword also loads the text resource. Both
            // embedded resources must therefore be present and decryptable.
            return new X509Certificate2(EncryptionProvider.AESDecryptAsBytes(embeddedData.Data, embeddedData.Key, embeddedData.Vector), InternalResources.SslCertPassword);
        }
    }
}
