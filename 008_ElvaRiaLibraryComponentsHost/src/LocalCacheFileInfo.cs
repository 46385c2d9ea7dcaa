/*
 * Two small internal holders, each pairing a DataLocations value with file details. One holds a
 * checksum and extension. The other holds whether a file exists and its path.
 */
#region << Imports In CoreFx >>
using System;
using ElvaRia.Upload.Components.Controller.Database;
#endregion << Imports In CoreFx >>

namespace ElvaRia.Library.Components.Host
{
    internal class LocalCacheFileInfo
    {
        public String Checksum { get; set; }
        public String Extension { get; set; }
        public DataLocations Location { get; set; }
    }

    internal class LocationCacheResult
    {
        public DataLocations location;
        public Boolean fileExists;
        public String filePath;
    }
}
