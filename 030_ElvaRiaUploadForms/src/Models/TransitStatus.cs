/*
 * Stages of a transit, numbered as powers of two without the Flags attribute.
 */
namespace ElvaRia.Upload.Forms.Models
{
    internal enum TransitStatus
    {
        Normal = 1,
        Initializing = 2,
        GeneratingHomeLinks = 4,
        GeneratingWirelessLinks = 8,
        EncodingLibraryContent = 16,
        SyncingStructure = 32,
    }
}
