using System;

namespace ElvaRia.Upload.Components.Data {
    /// <summary>
    /// Flags; a link can carry several of these types at once.
    /// </summary>
    [Flags]
    public enum LinkType {
        Wireless = 1,
        Home = 2,
        Direct = 4,
        Embedded = 8,
        WmvReencode = 16,
        StructureSync = 32,
        Mobile = 64,
        Tablet = 128
    }
}
