using System;
using System.IO;
using System.Linq;
using System.Text;
using global::ElvaRia.LocalCache.Resources.Helper;
using Xunit;
using CacheResources = global::ElvaRia.LocalCache.Resources;

namespace ElvaRia.Tests.LocalCacheResources
{
    /// <summary>
    /// The encrypted-resource reader on this test's own key, vector and data. The product's two hidden resources
    /// are absent, so the config values and the certificate stop at their own missing-resource error.
    /// </summary>
    public class LocalCacheResourcesTests
    {
        private const string Key = "0123456789abcdef0123456789abcdef";
        private const string Vector = "fedcba9876543210";
        private static readonly byte[] Plain = Encoding.UTF8.GetBytes("{\"ClientId\":\"test\"}");

        [Fact]
        public void ConfigValuesStopAtTheMissingTextResource()
        {
            Assert.Null(ResourceHelper.GetEmbeddedData("Data/ElvaRia.LocalCache.Text.dll"));
            var ex = Assert.Throws<ArgumentNullException>(() => CacheResources.InternalResources.ClientId);
            Assert.Equal("Failed to get embedded resource from Data/ElvaRia.LocalCache.Text.dll.", ex.ParamName);
        }

        [Fact]
        public void CertificateStopsAtTheMissingNativeResource()
        {
            Assert.Null(ResourceHelper.GetEmbeddedData("Data/ElvaRia.Native.dll"));
            var ex = Assert.Throws<ArgumentNullException>(() => CacheResources.SslCertificate.GetCertificate());
            Assert.Equal("Failed to get embedded resource from Data/ElvaRia.Native.dll.", ex.ParamName);
        }

        [Fact]
        public void AesRoundTripsBytesAndBase64()
        {
            byte[] cipher = EncryptionProvider.AESEncryptAsBytes(Plain, Key, Vector);
            Assert.Equal(32, cipher.Length);
            Assert.Equal(Plain, EncryptionProvider.AESDecryptAsBytes(cipher, Key, Vector));
            Assert.Equal(Encoding.UTF8.GetString(Plain), EncryptionProvider.AESDecrypt(Convert.FromBase64String(EncryptionProvider.AESEncrypt(Plain, Key, Vector)), Key, Vector));
        }

        [Fact]
        public void DecryptWithWrongKeyGivesNull()
        {
            byte[] cipher = EncryptionProvider.AESEncryptAsBytes(Plain, Key, Vector);
            Assert.Null(EncryptionProvider.AESDecrypt(cipher, Key.ToUpperInvariant(), Vector));
        }

        [Fact]
        public void ArgumentsAreChecked()
        {
            Assert.Throws<ArgumentOutOfRangeException>(() => EncryptionProvider.AESEncryptAsBytes(Plain, Key.Substring(1), Vector));
            Assert.Throws<ArgumentOutOfRangeException>(() => EncryptionProvider.AESDecryptAsBytes(Plain, Key, Vector + "0"));
            Assert.Throws<ArgumentNullException>(() => EncryptionProvider.AESEncrypt(null, Key, Vector));
        }

        [Fact]
        public void FileHelperWritesKeyVectorThenDataAndRejectsKeyOfOtherByteLength()
        {
            string file = Path.Combine(Path.GetTempPath(), "lcres_" + Guid.NewGuid().ToString("N"), "res.bin");
            try
            {
                byte[] cipher = EncryptionProvider.AESEncryptAsBytes(Plain, Key, Vector);
                FileHelper.WriteToFile(file, cipher, Key, Vector);

                byte[] written = File.ReadAllBytes(file);
                Assert.Equal(32 + 16 + cipher.Length, written.Length);
                Assert.Equal(Key + Vector, Encoding.UTF8.GetString(written, 0, 48));
                Assert.Equal(Plain, EncryptionProvider.AESDecryptAsBytes(written.Skip(48).ToArray(), Key, Vector));

                Assert.Throws<ArgumentException>(() => FileHelper.WriteToFile(file, cipher, "\u00e9" + Key.Substring(1), Vector));
            }
            finally
            {
                Directory.Delete(Path.GetDirectoryName(file), true);
            }
        }

        [Fact]
        public void EmbeddedResourceIsFoundByItsFormattedName()
        {
            var assembly = typeof(LocalCacheResourcesTests).Assembly;
            Assert.Equal("ResourceHelper test resource", Encoding.UTF8.GetString(ResourceHelper.GetEmbeddedResourceAsBytes("Data/ResourceHelperSample.txt", assembly)));
            Assert.Equal("ResourceHelper test resource", ResourceHelper.GetEmbeddedResource("Data\\ResourceHelperSample.txt"));
            Assert.Null(ResourceHelper.GetEmbeddedResourceAsBytes("Data/Absent.txt", assembly));
        }
    }
}
