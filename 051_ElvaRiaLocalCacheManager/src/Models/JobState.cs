/*
 * Lifecycle states of a download job as bit flags, so a state can be tested with HasFlag.
 */
using System;

namespace ElvaRia.LocalCache.Manager.Models
{
    [Flags]
    public enum JobState
    {
        None = 0,
        Queued = 1,
        Starting = 2,
        InProgress = 4,
        Aborted = 8,
        Completed = 16,
        Cancelling = 32,
        Cancelled = 64
    }
}
