using System;
using ZalroNex;

namespace ElvaRiaPackageUtil
{
    /// <summary>
    /// The product's content and password encryption, handed on to its one scheme, ZalroNex.Encryption,
    /// so that what one part writes another reads.
    /// </summary>
    public class CvCrypto : IDisposable
    {
        public CvCrypto()
        {
        }

        /// <summary>
        /// Encrypts the file in place (the start block of Encryption's file scheme).
        /// </summary>
        public void EncryptFile(string path)
        {
            new Encryption().EncryptFile(path);
        }

        /// <summary>
        /// Reverses EncryptFile in place.
        /// </summary>
        public void DecryptFile(string path)
        {
            new Encryption().DecryptFile(path);
        }

        public string SimpleDecrypt(byte[] data)
        {
            return Encryption.SimpleDecrypt(data ?? new byte[0]);
        }

        /// <summary>
        /// Base64 of Encryption.SimpleEncrypt's bytes, as stored for passwords.
        /// </summary>
        public string EncryptTo64BaseString(string text)
        {
            return Convert.ToBase64String(Encryption.SimpleEncrypt(text ?? string.Empty));
        }

        public string Decrypt64BaseString(string text)
        {
            if (string.IsNullOrEmpty(text))
                return string.Empty;
            return Encryption.SimpleDecrypt(Convert.FromBase64String(text));
        }

        public void Dispose()
        {
        }
    }
}
