using System.Xml.Linq;
using ElvaRia.License;
using Xunit;

namespace ElvaRia.Tests.License
{
    /// <summary>The licence file, the licence payload and the key checks, on their refusal paths.</summary>
    public class LicenceModelTests
    {
        [Fact]
        public void Encryption_DecryptReadsWhatEncryptWrote()
        {
            string plain = "<licence licence_name=\"Library\" licence_key=\"K-1\" />";

            string cipher = Encryption.Encrypt(plain);

            Assert.NotEqual(plain, cipher);
            Assert.Equal(plain, Encryption.Decrypt(cipher));
            Assert.Null(Encryption.Decrypt("not base64!", false));
        }

        [Fact]
        public void LoadFromXElement_RefusesAFileWhoseChecksumDoesNotMatch()
        {
            XNamespace ns = "urn:elvaria-com-au:license";
            var file = new XElement(ns + "licenses", new XAttribute("checksum", "00000000000000000000000000000000"),
                new XElement(ns + "custom", new XAttribute("key", "0000ABCD"), new XAttribute("school", "Any School")));

            var refusal = Assert.Throws<LicenseException>(() => ActivateData.LoadFromXElement(file));

            Assert.Equal("Invalid license file.", refusal.Message);
        }

        [Theory]
        [InlineData("not-a-key")]
        [InlineData("00000000")] // the right form, but it does not round-trip to a customer
        public void KeyChecks_RefuseAKeyThatIsNotValid(string key)
        {
            Assert.Equal("This is not a valid key.", Assert.Throws<LicenseException>(() => CustomKeyIdConverter.ToCustomId(key)).Message);
            Assert.Throws<LicenseException>(() => new CustomRepository().GetCustomInfo(key));
            Assert.Throws<LicenseException>(() => new ProductRepository().GetProductLicenses(key));
        }
    }
}
