/*
 * Holds the Windows service name shared by the stop and start actions.
 */
namespace ElvaRia.Wizard.Library
{
    public static class ServiceNames
    {
        public const string LibraryServer = "ElvaRia Library Server";
    }
}
