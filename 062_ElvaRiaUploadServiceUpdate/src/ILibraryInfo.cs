/*
 * Settable paths to the library server's database file and data directory.
 */
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Service.Update
{
	interface ILibraryInfo
    {
        string DatabaseFilePath { get; set; }

        string BinaryDirPath { get; set; }
    }
}
