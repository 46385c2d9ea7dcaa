using System;

namespace ElvaRia.Library.DownloadService
{
    /// <summary>
    /// Flags: a phase (Download, Install, Transcode) can be combined with a state, e.g. Download |
    /// Processing = 0x0404.
    /// </summary>
    [System.Runtime.Serialization.DataContract()]
    [Flags]
    public enum ProcessStatus
    {
        [System.Runtime.Serialization.EnumMember()]
        None = 0,

        [System.Runtime.Serialization.EnumMember()]
        Queued = 0x01,

        [System.Runtime.Serialization.EnumMember()]
        Starting = 0x02,

        [System.Runtime.Serialization.EnumMember()]
        Processing = 0x04,

        [System.Runtime.Serialization.EnumMember()]
        Aborted = 0x08,

        /// <summary>
        /// Hex 0x010 is 16, not 10; each member must keep a distinct single bit.
        /// </summary>
        [System.Runtime.Serialization.EnumMember()]
        Completed = 0x010,

        [System.Runtime.Serialization.EnumMember()]
        Cancelling = 0x020,

        [System.Runtime.Serialization.EnumMember()]
        Cancelled = 0x040,

        /// <summary>
        /// Phase bits start at 0x0400, leaving room between the states and the phases.
        /// </summary>
        [System.Runtime.Serialization.EnumMember()]
        Download = 0x0400,

        [System.Runtime.Serialization.EnumMember()]
        Install = 0x0800,

        [System.Runtime.Serialization.EnumMember()]
        Transcode = 0x01000,
    }
}
