/*
 * Carries the setup wizard's current step, which is None when a page sets no step.
 */
namespace ElvaRia.LocalCache.Web.Models;

public class SetupViewModel : BaseViewModel
{
    public SetupStep CurrentStep { get; set; } = SetupStep.None;
}

public enum SetupStep
{
    None,
    Credentials,
    DeviceName,
    StorageLocation
}
