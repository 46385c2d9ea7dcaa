/*
 * Link kinds as bit flags: Wireless through Tablet take bits 0 to 7, and the named flags continue
 * from bit 8 up to bit 34.
 */
using System;

namespace ElvaRia.Upload.Components.Data {
    /// <summary>
    /// Flags; a link can carry several of these types at once (more than 32 of them, hence long).
    /// </summary>
    [Flags]
    public enum LinkType : long {
        None = 0,
        /// <summary>
        /// Undefined aliases None; both are zero, so HasFlag(None) is true for every value.
        /// </summary>
        Undefined = None,
        Wireless = 1,
        Home = 2,
        Direct = 4,
        Embedded = 8,
        WmvReencode = 16,
        StructureSync = 32,
        Mobile = 64,
        Tablet = 128,
        LINKFLAG_ONLINE_EMBED = 1L << 8,
        LINKFLAG_WIRELESS_EMBED = 1L << 9,
        Sync = 1L << 10,
        ElvaRiaOnline = 1L << 11,
        ElvaRiaWireless = 1L << 12,
        ElvaRiaHome = 1L << 13,
        ElvaRiaTablet = 1L << 14,
        StructSync = 1L << 15,
        EncodingService = 1L << 16,
        EncodingVideo = 1L << 17,
        EncodeVideo = 1L << 18,
        WebLink = 1L << 19,
        FilePath = 1L << 20,
        CvLink = 1L << 21,
        Cached = 1L << 22,
        HomeURL = 1L << 23,
        HomeEmbeddedLink = 1L << 24,
        Online = 1L << 25,
        ConvertHome = 1L << 26,
        ConvertAudio = 1L << 27,
        UpdateClkMd5 = 1L << 28,
        TranscodeWireless = 1L << 29,
        PublishingVideo = 1L << 30,
        /// <summary>
        /// Bit 31 needs the long literal, since 1 &lt;&lt; 31 as an int would be negative.
        /// </summary>
        Recording = 1L << 31,
        /// <summary>
        /// First flag above 32 bits; it cannot fit an int, so values must stay long when stored or
        /// cast.
        /// </summary>
        RestoreFile = 1L << 32,
        Import = 1L << 33,
        Export = 1L << 34,
    }
}
