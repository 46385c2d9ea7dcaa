/*
 * Flags for where a record sits: the working folder, the library, both (0x0003) or neither (None).
 */
using System;

namespace ElvaRia.Library.DownloadService
{
    [Flags]
    [System.Runtime.Serialization.DataContract()]
    public enum RecordLocation
    {
        [System.Runtime.Serialization.EnumMember()]
        None = 0,

        [System.Runtime.Serialization.EnumMember()]
        WorkingFolder = 0x0001,

        [System.Runtime.Serialization.EnumMember()]
        Library = 0x0002,
    }
}
