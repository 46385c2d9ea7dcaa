/*
 * Processing states that combine as flags; for example, Completed | MissingFile gives 68.
 */
namespace ElvaRia.Upload.Forms.Models
{
    using System;

    [Flags]
    public enum ProcessStatus
    {
        Wait = 1,
        Running = 2,
        Completed = 4,
        Cancelled = 8,
        Aborted = 16,
        Stopped = 32,
        MissingFile = 64,
        WrongDuration = 128,
        WrongFileSize = 256,
    }
}
