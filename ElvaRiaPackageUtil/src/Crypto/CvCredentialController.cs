using System;
using System.Net;
using Microsoft.Win32;
using ZalroNex;

namespace ElvaRiaPackageUtil.ElvaRiaPackageUtil.Security
{
    /// <summary>
    /// The library proxy credential store: "ProxyUser" and "ProxyPass" under HKLM
    /// SOFTWARE\ElvaRia\ElvaRia Library, REG_BINARY through Encryption.SimpleEncrypt, the form
    /// ZalroNexObject reads.
    /// </summary>
    public class CvCredentialController : IDisposable
    {
        private const string LIBRARY_KEY_NAME = @"SOFTWARE\ElvaRia\ElvaRia Library";

        public CvCredentialController()
        {
        }

        /// <summary>
        /// The stored credential; a "domain\user" name is split into Domain and UserName.
        /// </summary>
        public NetworkCredential GetLibraryPlainCredential()
        {
            using (RegistryKey key = Registry.LocalMachine.OpenSubKey(LIBRARY_KEY_NAME, false))
            {
                if (key == null)
                    return null;
                string user = ReadEncrypted(key, "ProxyUser");
                string password = ReadEncrypted(key, "ProxyPass");
                string[] parts = user.Split(new[] { '\\' }, 2);
                return parts.Length == 2 ? new NetworkCredential(parts[1], password, parts[0]) : new NetworkCredential(user, password);
            }
        }

        public void SetLibraryPlainCredential(string user, string password)
        {
            using (RegistryKey key = Registry.LocalMachine.CreateSubKey(LIBRARY_KEY_NAME))
            {
                key.SetValue("ProxyUser", Encryption.SimpleEncrypt((user ?? string.Empty).Trim()), RegistryValueKind.Binary);
                key.SetValue("ProxyPass", Encryption.SimpleEncrypt((password ?? string.Empty).Trim()), RegistryValueKind.Binary);
            }
        }

        private static string ReadEncrypted(RegistryKey key, string name)
        {
            byte[] value = key.GetValue(name) as byte[];
            return value == null || value.Length == 0 ? string.Empty : Encryption.SimpleDecrypt(value).Trim();
        }

        public void Dispose()
        {
        }
    }
}
