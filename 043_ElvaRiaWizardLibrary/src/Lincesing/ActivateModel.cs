/*
 * Holds the wizard's activation state. The constructor sets the defaults: the key comes from
 * configuration, automatic activation is on, and download and manual activation are off. Proxy
 * settings come from a ProxySettingsModel that is created on first use and then reused, reached
 * through an implicit conversion.
 */
using System;
using System.ServiceProcess;
using ElvaRia.License;
using ElvaRia.Utils;

namespace ElvaRia.Wizard.Library.Lincesing
{
    public class ActivateModel:LicensedModel
    {
        private ActivateData _activateData;
        
        Lazy<Proxy.ProxySettingsModel> proxySettingsModelLazy;

        public ActivateModel()
        {
            // Lazy<T> with no factory builds the model with its parameterless constructor on the
            // first read of Value.
            proxySettingsModelLazy = new Lazy<Proxy.ProxySettingsModel>();
            ActivateKey = ElvaRia.Components.Configuration.CConfig.ElvaRia.ActivationKey;
            AutoActivate = true;
            TryDownload = false;
            ManualActivate = false;
            Violation = new Violation();
        }

        public bool AutoActivate { get; set; }

        public bool ManualActivate { get; set; }


        public bool TryDownload { get; set; }

        public override ActivateData ActivateData
        {

            get
            {
                return _activateData;
            }
            set
            {
                // Marks the model dirty only when the new value compares unequal, so assigning the
                // current value again does not set IsDirty.
                if (_activateData != value)
                {
                    _activateData = value;
                    IsDirty = true;
                }
            }
        }
        /// <summary>
        /// Lets a caller that holds an ActivateModel cast it to ProxySettingsModel. Each cast
        /// returns the same lazily created instance, so changes made through it persist.
        /// </summary>
        public static implicit operator Proxy.ProxySettingsModel(ActivateModel activateModel)
        {
            return activateModel.GetProxySettingsModel();
        }

        Proxy.ProxySettingsModel GetProxySettingsModel()
        {
            return proxySettingsModelLazy.Value;
        }
        public string ActivateKey { get; set; }

        public Violation Violation { get; set; }

        public ServiceControllerStatus ElvaRiaLibraryServiceStatus { get; set; }


        public string LicenseFileName { get; set; }
    }
}
