/*
 * Fixed sizes and page magic numbers for the opfs format. Root and data header pages are both
 * 4096, and each page type carries its own uint tag. FileClosedDelegate is a callback taking one
 * file of an IFileSystemFile type.
 */
namespace ElvaRia.LocalCache.Caching.Stores.FileSystems.opfs
{
    internal static class Constants
    {
        internal const int RootPageSize = 4096;
        internal const int DataHeaderPageSize = 4096;

        internal static class MagicNumbers
        {
            public const uint OpfsHeader = 0x6F706673; // opfs
            public const uint OpfsBitmapPage = 0x6F706662; // opfb
            public const uint OpfsDataHeader = 0x6F706664; // opfd
            public const uint OpfsExtentPage = 0x6F706665; // opfe
            public const uint OpfsIndexFilePage = 0x6F706666; // opff
        }
    }

    public delegate void FileClosedDelegate<in TFile>(TFile file) where TFile : IFileSystemFile;
}
