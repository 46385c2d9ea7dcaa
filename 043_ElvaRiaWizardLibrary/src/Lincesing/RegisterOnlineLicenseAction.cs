/*
 * Stores an Online account name and encoded password, taken from the decrypted Online product
 * license, in the HKLM ElvaRia Home registry key. As in the Exchange action, it writes only when
 * neither HomeAccountName nor HomeAccountPassword is already present. Execute records this in
 * _overrided, and Rollback uses the flag to delete only values this instance may have written, so
 * Execute must run first on the same object.
 */
using System;
using System.Linq;

using ElvaRia.ServiceModel;
using ElvaRiaPackageUtil;
using Microsoft.Win32;

namespace ElvaRia.Wizard.Library.Lincesing
{
    public class RegisterOnlineLicenseAction : ObjectWithSite, IAction
    {
        /// <summary>
        /// True when Execute found neither account value in the key; only then does Rollback delete
        /// anything.
        /// </summary>
        private bool _overrided = false;
        #region IAction Members

        public void Execute(IWizardData data)
        {
            var model = (ActivateModel)data;
            var product = model.ActivateData.ProductLicenses.SingleOrDefault(l => l.Product == "Online");
            RegistryKey registryKey = Registry.LocalMachine.CreateSubKey(@"Software\ElvaRia\ElvaRia Home");
            Site.GetService<IStatusBarService>().SafeSetStatus("Registering ElvaRia Online.");

            try
            {
                var valueNames = registryKey.GetValueNames();
                valueNames = registryKey.GetValueNames();
                // The name comparison ignores case, and either value alone is enough to stop the
                // write.
                _overrided = !valueNames.Any(n => string.Equals("HomeAccountName", n, StringComparison.OrdinalIgnoreCase) || string.Equals("HomeAccountPassword", n, StringComparison.OrdinalIgnoreCase));
                if (_overrided && product != null && product.IsLicensed)
                {
                    // The decrypted text is split at the first dash only, so "name-pa-ss" yields
                    // the name "name" and the password "pa-ss".
                    var userInformations = ElvaRia.License.Encryption.Decrypt(product.License).Split(new char[] { '-' }, 2, StringSplitOptions.RemoveEmptyEntries);
                    registryKey.SetValue("HomeAccountName", userInformations[0]);
                    // Without a dash there is no password part, so an empty string is stored;
                    // otherwise the password is passed through CvCrypto into a base-64 string.
                    registryKey.SetValue("HomeAccountPassword", userInformations.Length == 2 ? new CvCrypto().EncryptTo64BaseString(userInformations[1]) : string.Empty);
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
                var product = model.ActivateData.ProductLicenses.SingleOrDefault(l => l.Product == "Online");
                RegistryKey registryKey = Registry.LocalMachine.CreateSubKey(@"Software\ElvaRia\ElvaRia Home");
                Site.GetService<IStatusBarService>().SafeSetStatus("Unregistering ElvaRia Online.");
                try
                {
                    registryKey.DeleteValue("HomeAccountName", false);
                    registryKey.DeleteValue("HomeAccountPassword", false);
                }
                finally
                {
                    registryKey.Close();
                }
            }
        }

        #endregion
    }
}
