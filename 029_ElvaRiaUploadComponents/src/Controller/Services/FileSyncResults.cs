/*
 * Bit flags, each a distinct power of two, so states can be combined.
 */
using System;

namespace ElvaRia.Upload.Components.Controller.Services {
    [Flags]
    public enum FileSyncResults {
        Starting = 1,
        Running = 2,
        Aborted = 4,
        Completed = 8,
        Convertion = 16,
        Synchronization = 32
    }
}
