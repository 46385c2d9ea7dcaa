/*
 * Record processing stages that combine as flags; for example, Conversion | Synchronization gives
 * 6.
 */
namespace ElvaRia.Upload.Forms.Models
{
    using System;

    [Flags]
    public enum RecordStage
    {
        Refresh = 1,
        Conversion = 2,
        Synchronization = 4,
        CoverImage = 8,
        Chapter = 16,
    }
}
