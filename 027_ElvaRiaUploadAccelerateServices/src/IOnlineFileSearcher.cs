/*
 * Contract for taking found library files one at a time, opening a file's data by checksum, and
 * checking whether the search has ended.
 */
using System;
using ElvaRia.Upload.Accelerate.Services;
using ElvaRia.Upload.Accelerate.DataContracts;
using System.IO;

namespace ElvaRia.Upload.Accelerate.Services
{
    internal interface IOnlineFileSearcher
    {
        LibraryOnlineFileInfo GetNextFile();

        Stream GetDataStream(Guid checksum);

        bool IsSearchCompleted();
    }
}
