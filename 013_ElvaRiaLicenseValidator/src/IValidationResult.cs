/*
 * Minimal contract for a validation result: whether its licence has expired.
 */
namespace ElvaRia.License.Validator
{
    using ElvaRia.License;

    public interface IValidationResult
    {
        bool LicenceExpired { get; }
    }
}
