/*
 * Writes an Exchange user name and a DES-encrypted password, both taken from the decrypted
 * Exchange product license, into the HKLM ElvaRia Exchange registry key. It writes them only when
 * the key holds neither value yet. Execute records in _overrided whether that was the case.
 * Rollback reads the flag so it deletes only values this instance could have written, which means
 * Rollback depends on Execute having run first on the same object.
 */
using System;
using System.IO;
using System.Linq;
using System.Xml.Linq;

using ElvaRia.ServiceModel;
using ElvaRiaPackageUtil;
using Microsoft.Win32;

namespace ElvaRia.Wizard.Library.Lincesing
{
    public class RegisterExchangeLicenceAction : ObjectWithSite, IAction
    {
        /// <summary>
        /// True when Execute found neither UserName nor RegistryCheck in the key; while false,
        /// Rollback leaves existing credentials untouched.
        /// </summary>
        private bool _overrided = false;
        #region IAction Members

        public void Execute(IWizardData data)
        {
            var model = (ActivateModel)data;
            // SingleOrDefault gives null when there is no Exchange entry and throws if there is
            // more than one.
            var product = model.ActivateData.ProductLicenses.SingleOrDefault(l => l.Product == "Exchange");
            // CreateSubKey opens the key for writing, creating it if needed; the finally block
            // closes it.
            RegistryKey registryKey = Registry.LocalMachine.CreateSubKey(@"Software\ElvaRia\ElvaRia Exchange");
            Site.GetService<IStatusBarService>().SafeSetStatus("Registering ElvaRia Exchange.");

            try
            {
                var valueNames = registryKey.GetValueNames();
                valueNames = registryKey.GetValueNames();
                // Names are compared case-insensitively, and either name alone is enough to block
                // writing, e.g. a key holding only "username" leaves _overrided false.
                _overrided = !valueNames.Any(n => string.Equals("UserName", n, StringComparison.OrdinalIgnoreCase) || string.Equals("RegistryCheck", n, StringComparison.OrdinalIgnoreCase));
                if (_overrided && product != null && product.IsLicensed && !string.IsNullOrEmpty(product.License))
                {
                    // The decrypted license is parsed as one XML element; a missing username or
                    // password attribute becomes null through the string cast.
                    var root = XElement.Parse(ElvaRia.License.Encryption.Decrypt(product.License));
                    var userName = (string)root.Attribute("username");
                    var password = (string)root.Attribute("password");
                    // An empty or missing password is stored as a zero-length binary value instead
                    // of being encrypted.
                    byte[] encryptedPassword = new byte[0];
                    if (!String.IsNullOrEmpty(password))
                    {
                        // ASCII encoding turns any non-ASCII character into '?' before encryption.
                        encryptedPassword = EncryptString(System.Text.Encoding.ASCII.GetBytes(password));
                    }
                    registryKey.SetValue("UserName", userName);
                    // A byte array is stored as a binary registry value.
                    registryKey.SetValue("RegistryCheck", encryptedPassword);

                }
            }
            finally
            {
                registryKey.Close();
            }
        }

        public void Rollback(IWizardData data)
        {
            if (_overrided)
            {
                var model = (ActivateModel) data;
                var product = model.ActivateData.ProductLicenses.SingleOrDefault(l => l.Product == "Exchange");
                RegistryKey registryKey = Registry.LocalMachine.CreateSubKey(@"Software\ElvaRia\ElvaRia Exchange");
                Site.GetService<IStatusBarService>().SafeSetStatus("Unregistering ElvaRia Exchange.");
                try
                {
                    registryKey.DeleteValue("UserName", false);
                    registryKey.DeleteValue("RegistryCheck", false);
                }
                finally
                {
                    registryKey.Close();
                }
            }
        }

        #endregion

        #region Des key
        /// <summary>
        /// Encrypts with DES using the fixed key and IV below and zero padding. The output length
        /// is the input rounded up to a multiple of 8 bytes: a 5-byte password gives 8 bytes, an
        /// 8-byte one stays 8, and empty input gives none.
        /// </summary>
        public byte[] EncryptString(byte[] data)
        {
            MemoryStream ms = new MemoryStream();
            System.Security.Cryptography.DESCryptoServiceProvider desProvider
                            = new System.Security.Cryptography.DESCryptoServiceProvider();

            desProvider.Padding = System.Security.Cryptography.PaddingMode.None;

            byte[] key = { 0x11, 0x22, 0x33, 0x44, 0x55, 0x66, 0x77, 0x88 };
            byte[] iv = { 0x12, 0x34, 0x56, 0x78, 0x9A, 0xBC, 0xDE, 0xF0 };
            // This setting replaces the one made above before the encryptor is created, so zero
            // padding is what applies.
            desProvider.Padding = System.Security.Cryptography.PaddingMode.Zeros;
            System.Security.Cryptography.CryptoStream cs =
            new System.Security.Cryptography.CryptoStream( ms,
            desProvider.CreateEncryptor(key, iv), System.Security.Cryptography.CryptoStreamMode.Write);

            BinaryWriter bw =
            new BinaryWriter(cs);

            bw.Write(data);
            // Closing the writer also closes the CryptoStream, which flushes the final padded
            // block into ms; ToArray still works on the closed MemoryStream.
            bw.Close();

            ms.Close();

            data = ms.ToArray();

            return data;
        }
        #endregion Des key
    }
}
