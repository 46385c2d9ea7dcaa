/*
 * Contract for a source of activation data tied to a licensee.
 */
namespace ElvaRia.License.Validator
{
    using System.Collections.Generic;

    public interface ILicenceRepository
    {
        CustomInfo Licensee { get; set; }

        IEnumerable<ActivateData> GetActivationData();
    }
}
