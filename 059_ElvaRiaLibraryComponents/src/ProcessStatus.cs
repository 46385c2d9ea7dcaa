using System.Threading.Tasks;

namespace ElvaRia.Library.Components
{
    /// <summary>
    /// No [Flags] attribute; names travel as text through ProcessStatusName, so renaming a member
    /// changes serialized data.
    /// </summary>
    public enum ProcessStatus
    {
        Unstarted = 0x0000,
        /// <summary>
        /// Starting the task
        /// </summary>
        Starting = 0x0001,
        /// <summary>
        /// Task is running
        /// </summary>
        Running = 0x0010,
        /// <summary>
        /// Task has been completed
        /// </summary>
        Completed = 0x0100,

        /// <summary>
        /// Task has been aborted with errors
        /// </summary>
        Aborted = 0x1000,
        /// <summary>
        /// Cancel the task
        /// </summary>
        Canceling = 0x10000,
        /// <summary>
        /// Task has been canceled
        /// </summary>
        Canceled = 0x100000,

        // Binary-deletion states: distinct bits, the host ORs the finished ones into a mask.
        BinaryDeletionInitializing = 0x1000000,
        BinaryDeletionStarted = 0x2000000,
        BinaryDeletionCanceling = 0x4000000,
        BinaryDeletionCanceled = 0x8000000,
        BinaryDeletionCompleted = 0x10000000,
        BinaryDeletionFailed = 0x20000000,

        // States the library host, its validators and the upload forms report; each its own value.
        None = 0x0002,
        Undefined = 0x0003,
        Uninitialized = 0x0004,
        Unknown = 0x0005,
        Idle = 0x0006,
        Ready = 0x0007,
        Started = 0x0008,
        Processing = 0x0009,
        Successful = 0x000A,
        Finished = 0x000B,
        FinishSuccess = 0x000C,
        Cancelled = 0x000D,
        OperationCanceled = 0x000E,
        Removing = 0x000F,
        Error = 0x0020,
        Failed = 0x0021,
        ProcessingError = 0x0022,
        UnknownError = 0x0023,
        AbortedUnrecoverableError = 0x0024,
        ContentIsRemoved = 0x0025,
        CvHomeAssetDBSyncFailed = 0x0026,
        FilesRemovalFailed = 0x0027,
        FinishError_CacheLocal_DataAbsent = 0x0028,
        IgrFileStatusCheckSuccess256 = 0x0029,
        IgrFileStatusCheckCouldNotFetch4096 = 0x002A,
        IgrFileStatusCheckCachserverFail4096 = 0x002B
    }

}
