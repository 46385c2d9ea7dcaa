/*
 * Encrypts and decrypts byte arrays with AES, using a text key and initialisation vector. The
 * encrypt side can return base64 text and the decrypt side can return UTF-8 text. Both byte-level
 * methods check their arguments the same way, turn the strings into a 32-byte key and a 16-byte
 * vector, and run the data through a CryptoStream. The string wrappers only convert that result.
 * Errors inside the cipher work come back as null rather than as an exception, so callers must
 * check for null.
 */
using ElvaRia.LocalCache.Resources.Internal;
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace ElvaRia.LocalCache.Resources.Helper
{
    public class EncryptionProvider
    {
        /// <summary>
        /// Encrypts data with AES and encodes the encrypted data as base64.
        /// </summary>
        /// <param name="data">The data that is to be encrypted.</param>
        /// <param name="key">The encryption key.</param>
        /// <param name="vector">The encryption initialisation vector.</param>
        public static string AESEncrypt(byte[] data, string key, string vector)
        {
            // The base64 text encodes the ciphertext, but AESDecrypt takes raw bytes, so a round
            // trip needs Convert.FromBase64String on this result first.
            byte[] encrypted = AESEncryptAsBytes(data, key, vector);
            return encrypted == null ? null : Convert.ToBase64String(encrypted);
        }

        /// <summary>
        /// Encrypts data with AES.
        /// </summary>
        /// <param name="data">The data that is to be encrypted.</param>
        /// <param name="key">The encryption key.</param>
        /// <param name="vector">The encryption initialisation vector.</param>
        public static byte[] AESEncryptAsBytes(byte[] data, string key, string vector)
        {
            // These checks sit outside the try block, so a null, blank or wrongly sized key or
            // vector throws instead of yielding null. Min and max are equal, so the key must be
            // exactly 32 characters and the vector exactly 16.
            CheckArgument.IsNotNull(data, nameof(data));
            CheckArgument.IsStringNotEmpty(key, nameof(key));
            CheckArgument.IsNotOutOfRange(key.Length, Internal.Constants.KeyLength, Internal.Constants.KeyLength, nameof(key));
            CheckArgument.IsStringNotEmpty(vector, nameof(vector));
            CheckArgument.IsNotOutOfRange(vector.Length, Internal.Constants.VectorLength, Internal.Constants.VectorLength, nameof(vector));

            byte[] byteKey = new byte[Internal.Constants.KeyLength];
            // The length is already checked, so PadRight adds nothing here. The copy takes the
            // first 32 UTF-8 bytes, so a key with multibyte characters is cut short rather than
            // rejected.
            Array.Copy(Encoding.UTF8.GetBytes(key.PadRight(byteKey.Length)), byteKey, byteKey.Length);

            byte[] byteVector = new byte[Internal.Constants.VectorLength];
            Array.Copy(Encoding.UTF8.GetBytes(vector.PadRight(byteVector.Length)), byteVector, byteVector.Length);

            using (Aes aes = Aes.Create())
            {
                // Aes.Create defaults to CBC with PKCS7 padding, so the output is rounded up to
                // the next 16-byte block: 20 input bytes give 32, and 32 give 48.
                try
                {
                    using (MemoryStream ms = new MemoryStream())
                    {
                        using (CryptoStream cs = new CryptoStream(ms, aes.CreateEncryptor(byteKey, byteVector), CryptoStreamMode.Write))
                        {
                            cs.Write(data, 0, data.Length);
                            // This writes the final padded block; reading ms before it would miss
                            // that last block.
                            cs.FlushFinalBlock();
                            return ms.ToArray();
                        }
                    }
                }
                catch
                {
                    // Any cryptographic or stream error is swallowed here and reported as null.
                    return null;
                }
            }
        }

        /// <summary>
        /// Decrypts data with AES.
        /// </summary>
        /// <param name="data">The data that is to be decrypted.</param>
        /// <param name="key">The decryption key.</param>
        /// <param name="vector">The decryption initialisation vector.</param>
        public static string AESDecrypt(byte[] data, string key, string vector)
        {
            byte[] decrypted = AESDecryptAsBytes(data, key, vector);
            return decrypted == null ? null : Encoding.UTF8.GetString(decrypted);
        }

        /// <summary>
        /// Decrypts data with AES.
        /// </summary>
        /// <param name="data">The data that is to be decrypted.</param>
        /// <param name="key">The decryption key.</param>
        /// <param name="vector">The decryption initialisation vector.</param>
        public static byte[] AESDecryptAsBytes(byte[] data, string key, string vector)
        {
            CheckArgument.IsNotNull(data, nameof(data));
            CheckArgument.IsStringNotEmpty(key, nameof(key));
            CheckArgument.IsNotOutOfRange(key.Length, Internal.Constants.KeyLength, Internal.Constants.KeyLength, nameof(key));
            CheckArgument.IsStringNotEmpty(vector, nameof(vector));
            CheckArgument.IsNotOutOfRange(vector.Length, Internal.Constants.VectorLength, Internal.Constants.VectorLength, nameof(vector));

            byte[] byteKey = new byte[Internal.Constants.KeyLength];
            Array.Copy(Encoding.UTF8.GetBytes(key.PadRight(byteKey.Length)), byteKey, byteKey.Length);

            byte[] byteVector = new byte[Internal.Constants.VectorLength];
            Array.Copy(Encoding.UTF8.GetBytes(vector.PadRight(byteVector.Length)), byteVector, byteVector.Length);

            using (Aes aes = Aes.Create())
            {
                try
                {
                    // The input array backs the read stream, and the decryptor strips the PKCS7
                    // padding, so the result has the original plaintext length.
                    using (MemoryStream ms = new MemoryStream(data))
                    {
                        using (CryptoStream cs = new CryptoStream(ms, aes.CreateDecryptor(byteKey, byteVector), CryptoStreamMode.Read))
                        {
                            using (var memoryStream = new MemoryStream())
                            {
                                int byteReceived;
                                byte[] receiveBuffer = new byte[1024];
                                // Reads in 1024-byte chunks until Read returns 0, because the
                                // plaintext length is only known once the padding is removed.
                                while ((byteReceived = cs.Read(receiveBuffer, 0, receiveBuffer.Length)) > 0)
                                {
                                    memoryStream.Write(receiveBuffer, 0, byteReceived);
                                }
                                return memoryStream.ToArray();
                            }
                        }
                    }
                }
                catch
                {
                    // A wrong key, a wrong vector or altered ciphertext usually fails the padding
                    // check and ends here as null.
                    return null;
                }
            }
        }
    }
}
