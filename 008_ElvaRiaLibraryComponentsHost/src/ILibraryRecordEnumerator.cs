using System;
using System.Collections.Generic;

namespace ElvaRia.Library.Components.Host
{
    /// <summary>
    /// Enumerates library record ids read from the library database at DatabaseFilePath.
    /// </summary>
    public interface ILibraryRecordEnumerator : IEnumerator<Int32>
    {
        String DatabaseFilePath { get; set; }
    }
}
