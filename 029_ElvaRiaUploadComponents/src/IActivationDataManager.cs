/*
 * Contract that supplies an activation key as a string.
 */
namespace ElvaRia.Upload.Components {
    public interface IActivationDataManager {
        string GetActivationKey ();
    }
}
