/*
 * Computes SHA-256 digests as 64-character lowercase hex text, either from a string's UTF-8 bytes
 * or from a stream read to its end. Each call creates and disposes its own SHA256 instance.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace ElvaRia.LocalCache.Common.Hashing.Generators
{
    public class Sha256HashGenerator : IHashGenerator
    {
        public string Hash(string input)
        {
            using (var sha256 = SHA256.Create())
            {
                var bytes = Encoding.UTF8.GetBytes(input);
                return Parse(sha256.ComputeHash(bytes));
            }
        }
        
        public string Hash(Stream inputStream)
        {
            using (var sha256 = SHA256.Create())
            {
                // Hashing starts at the stream's current position, and the stream is left open for
                // the caller.
                return Parse(sha256.ComputeHash(inputStream));
            }
        }

        private static string Parse(byte[] bytes)
        {
            return BitConverter.ToString(bytes).Replace("-", "").ToLower();
        }
    }
}
