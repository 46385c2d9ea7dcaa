using ElvaRia.License;
using ElvaRia.Utils;

namespace ElvaRia.Wizard.Library.Lincesing
{
    /// <summary>
    /// Wizard data holding the activation data whose licensed content libraries
    /// LicensedContentLibrariesPage shows.
    /// </summary>
    public class LicensedModel : WizardData
    {
        public virtual ActivateData ActivateData { get; set; }
    }
}
