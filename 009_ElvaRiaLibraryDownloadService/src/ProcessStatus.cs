/*
 * Bit flags for the state and phase of a task, plus named combinations, carried in
 * ProcessProgress.Status. Single bits mark a state such as Queued, Cancelled or Error, a phase
 * such as Download, Install, Transcode or Packaging, a queue position or an outcome; the later
 * members are aliases or unions of those bits. Because many names share one value, read a status
 * by masking bits rather than by comparing or printing its name.
 */
using System;

namespace ElvaRia.Library.DownloadService
{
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

        [System.Runtime.Serialization.EnumMember()]
        Completed = 0x010,

        [System.Runtime.Serialization.EnumMember()]
        Cancelling = 0x020,

        [System.Runtime.Serialization.EnumMember()]
        Cancelled = 0x040,

        /// <summary>
        /// Phase bits start at 0x0400; 0x0100 and 0x0200 are unassigned, and Error below takes
        /// 0x080, between Cancelled and Download.
        /// </summary>
        [System.Runtime.Serialization.EnumMember()]
        Download = 0x0400,

        [System.Runtime.Serialization.EnumMember()]
        Install = 0x0800,

        [System.Runtime.Serialization.EnumMember()]
        Transcode = 0x01000,

        // State and queue bits used by the host's download tasks and managers.
        [System.Runtime.Serialization.EnumMember()]
        Error = 0x080,

        [System.Runtime.Serialization.EnumMember()]
        Waiting = 0x02000,

        [System.Runtime.Serialization.EnumMember()]
        IsQueued = 0x04000,

        [System.Runtime.Serialization.EnumMember()]
        InProcess = 0x08000,

        [System.Runtime.Serialization.EnumMember()]
        Step1 = 0x010000,

        [System.Runtime.Serialization.EnumMember()]
        Normal = 0x020000,

        [System.Runtime.Serialization.EnumMember()]
        Packaging = 0x040000,

        [System.Runtime.Serialization.EnumMember()]
        Ended = 0x080000,

        [System.Runtime.Serialization.EnumMember()]
        All_Downloaded = 0x0100000,

        [System.Runtime.Serialization.EnumMember()]
        All_Deployed = 0x0200000,

        [System.Runtime.Serialization.EnumMember()]
        None_Error = 0x0400000,

        [System.Runtime.Serialization.EnumMember()]
        QueueItemForceToStop = 0x0800000,

        /// <summary>
        /// Highest single bit, 0x01000000; every combination still fits in an int.
        /// </summary>
        [System.Runtime.Serialization.EnumMember()]
        QueueItemForceCancel = 0x01000000,

        // Names of the same states and phases; a final success carries None_Error with
        // All_Downloaded or All_Deployed, and no queue bit (Waiting, IsQueued, InProcess).
        [System.Runtime.Serialization.EnumMember()]
        Pending = Queued,

        /// <summary>
        /// QueuedForDownload is 0x01 | 0x0400 = 0x0401; HasFlag or (s &amp; QueuedForDownload) ==
        /// QueuedForDownload needs both bits, so plain Queued (0x01) does not match.
        /// </summary>
        [System.Runtime.Serialization.EnumMember()]
        QueuedForDownload = Queued | Download,

        /// <summary>
        /// Started and HandleBegin both equal Starting, 0x02; when names share a value, which one
        /// Enum.ToString returns is not fixed.
        /// </summary>
        [System.Runtime.Serialization.EnumMember()]
        Started = Starting,

        [System.Runtime.Serialization.EnumMember()]
        HandleBegin = Starting,

        [System.Runtime.Serialization.EnumMember()]
        Running = Processing,

        [System.Runtime.Serialization.EnumMember()]
        Working = Processing,

        [System.Runtime.Serialization.EnumMember()]
        Downloading = Download,

        /// <summary>
        /// Installing is 0x0800 | 0x0200000 = 0x0200800, so it already carries the All_Deployed
        /// bit.
        /// </summary>
        [System.Runtime.Serialization.EnumMember()]
        Installing = Install | All_Deployed,

        [System.Runtime.Serialization.EnumMember()]
        RunningPostResolutionTask = Processing | Install,

        [System.Runtime.Serialization.EnumMember()]
        Failed = Error,

        [System.Runtime.Serialization.EnumMember()]
        Failure = Error,

        /// <summary>
        /// Succeeded is 0x010 | 0x0400000 = 0x0400010: Completed and None_Error, but neither
        /// All_Downloaded nor All_Deployed.
        /// </summary>
        [System.Runtime.Serialization.EnumMember()]
        Succeeded = Completed | None_Error,

        /// <summary>
        /// WorkDone equals QuequeItemDownloaded, 0x0410, so the two cannot be told apart.
        /// </summary>
        [System.Runtime.Serialization.EnumMember()]
        WorkDone = Download | Completed,

        [System.Runtime.Serialization.EnumMember()]
        WorkComplete = Completed | All_Downloaded | None_Error,

        [System.Runtime.Serialization.EnumMember()]
        PackagingCancelled = Packaging | Cancelled,

        [System.Runtime.Serialization.EnumMember()]
        PackagingError = Packaging | Error,

        [System.Runtime.Serialization.EnumMember()]
        Abort = Aborted,

        /// <summary>
        /// Aborting is 0x08 | 0x020 = 0x028, so HasFlag(Abort) is true for it.
        /// </summary>
        [System.Runtime.Serialization.EnumMember()]
        Aborting = Aborted | Cancelling,

        [System.Runtime.Serialization.EnumMember()]
        Canceled = Cancelled,

        [System.Runtime.Serialization.EnumMember()]
        DownloadCancelled = Download | Cancelled,

        [System.Runtime.Serialization.EnumMember()]
        QuequeItemDownloading = Download | Processing,

        [System.Runtime.Serialization.EnumMember()]
        QuequeItemDownloaded = Download | Completed,

        [System.Runtime.Serialization.EnumMember()]
        QuequeItemError = Download | Error,

        /// <summary>
        /// QuequeItemCancelled is 0x0800000 | 0x01000000 | 0x040 = 0x01800040; it holds the
        /// Cancelled bit, so HasFlag(Canceled) is true for it.
        /// </summary>
        [System.Runtime.Serialization.EnumMember()]
        QuequeItemCancelled = QueueItemForceToStop | QueueItemForceCancel | Cancelled,

        [System.Runtime.Serialization.EnumMember()]
        QueueItemInstalling = Install | Processing,

        /// <summary>
        /// QueueItemInstalled is 0x0800 | 0x010 | 0x0200000 | 0x0400000 = 0x0600810, which contains
        /// every bit of Succeeded.
        /// </summary>
        [System.Runtime.Serialization.EnumMember()]
        QueueItemInstalled = Install | Completed | All_Deployed | None_Error,

        [System.Runtime.Serialization.EnumMember()]
        QueueItemCancel = Cancelled,

        [System.Runtime.Serialization.EnumMember()]
        QueueItemWithError = Install | Error,
    }
}
