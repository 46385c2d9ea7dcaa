/*
 * Copies the licence name and key from the decrypted Library product license into the HKLM ElvaRia
 * Library registry key as School Name and License Key. If there is no usable Library license, it
 * removes those values instead. AssemblyID_A is deleted on every path of both Execute and
 * Rollback. Rollback removes all three values unconditionally and does not restore whatever was
 * there before Execute ran.
 */
using System;
using System.Linq;
using System.Xml.Linq;
using ElvaRia.ServiceModel;
using ElvaRiaPackageUtil;
using Microsoft.Win32;

namespace ElvaRia.Wizard.Library.Lincesing
{
    public class RegisterLibraryLicenseAction : ObjectWithSite, IAction
    {
        #region IAction Members

        public void Execute(IWizardData data)
        {
            var model = (ActivateModel)data;
            var product = model.ActivateData.ProductLicenses.SingleOrDefault(l => l.Product == "Library");
            RegistryKey registryKey = Registry.LocalMachine.CreateSubKey(@"Software\ElvaRia\ElvaRia Library");
            Site.GetService<IStatusBarService>().SafeSetStatus("Registering ElvaRia Publisher.");

            try
            {
                // A usable license needs an entry that is licensed and has non-empty license text;
                // anything else falls to the clearing branch.
                if (product != null && product.IsLicensed && !string.IsNullOrEmpty(product.License))
                {
                    var license = XElement.Parse(ElvaRia.License.Encryption.Decrypt(product.License));
                    // Missing XML attributes produce null strings here.
                    registryKey.SetValue("School Name", (string)license.Attribute("licence_name"));
                    registryKey.SetValue("License Key", (string)license.Attribute("licence_key"));
                    // Passing false to DeleteValue means an absent value is not an error.
                    registryKey.DeleteValue("AssemblyID_A", false);
                }
                else
                {
                    registryKey.DeleteValue("School Name", false);
                    registryKey.DeleteValue("License Key", false);
                    registryKey.DeleteValue("AssemblyID_A", false);
                }
            }
            finally
            {
                registryKey.Close();
            }
        }

        /// <summary>
        /// Needs no state from Execute, so it clears the values even if Execute wrote nothing.
        /// </summary>
        public void Rollback(IWizardData data)
        {
            var model = (ActivateModel)data;
            var product = model.ActivateData.ProductLicenses.SingleOrDefault(l => l.Product == "Library");
            RegistryKey registryKey = Registry.LocalMachine.CreateSubKey(@"Software\ElvaRia\ElvaRia Library");
            Site.GetService<IStatusBarService>().SafeSetStatus("Unregistering ElvaRia Publisher.");

            try
            {
                registryKey.DeleteValue("School Name", false);
                registryKey.DeleteValue("License Key", false);
                registryKey.DeleteValue("AssemblyID_A", false);
            }
            finally
            {
                registryKey.Close();
            }
        }

        #endregion
    }
}
