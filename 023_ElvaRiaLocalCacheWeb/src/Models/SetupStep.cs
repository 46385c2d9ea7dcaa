/*
 * Setup wizard steps that a page marks as current; None is the enum's default value.
 */
namespace ElvaRia.LocalCache.Web.Models
{
    public enum SetupStep
    {
        None,
        Credentials,
        DeviceName,
        StorageLocation
    }
}
