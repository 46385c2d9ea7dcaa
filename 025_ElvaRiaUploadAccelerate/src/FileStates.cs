namespace ElvaRia.Upload.Accelerate
{
    /// <summary>
    /// Indicates the states of file search.
    /// </summary>
    public enum FileSearchStates
    {
        /// <summary>
        /// Zero is the default value, so a state never set reads as None, distinct from Unstarted.
        /// </summary>
        None = 0,

        /// <summary>
        /// Unstarted means the search is known and queued but has not begun; members after it take
        /// values in declared order.
        /// </summary>
        Unstarted,

        /// <summary>
        /// When gets the file data, It is in the doing state.
        /// </summary>
        Searching,

        /// <summary>
        /// Indicates the process is completed successfully.
        /// </summary>
        Completed,

        /// <summary>
        /// Indicates the process is aborted,because of exception.
        /// </summary>
        Aborted,

        /// <summary>
        /// Indicates the process is cancelled, because of user action.
        /// </summary>
        Cancelled,

        // Names the callers use for the states above; Paused and CompletedWithError are states of their own.
        Uninitialized = None, Prepare = Unstarted, Preparing = Unstarted, Initializing = Unstarted,
        Started = Searching, Search = Searching, Processing = Searching, Finished = Completed, EndSearch = Completed,
        Canceled = Cancelled, Paused, CompletedWithError
    }

    /// <summary>
    /// Indicates the states of file upload.
    /// </summary>
    public enum FileUploadStates
    {
        /// <summary>
        /// Zero is the default value, so an upload state never set reads as None rather than any
        /// real stage.
        /// </summary>
        None = 0,

        /// <summary>
        /// Unstarted sits between None and Uploading; reordering members changes their stored
        /// numeric values.
        /// </summary>
        Unstarted,

        /// <summary>
        /// Start uploading file.
        /// </summary>
        Uploading,

        /// <summary>
        /// Indicates the process is completed successfully.
        /// </summary>
        Completed,

        /// <summary>
        /// Indicates the process is aborted,because of exception.
        /// </summary>
        Aborted,

        /// <summary>
        /// Indicates the process is cancelled, because of user action.
        /// </summary>
        Cancelled,

        // Names the callers use for the states above.
        Idle = None, Preparing = Unstarted, Canceled = Cancelled, Uploaded = Completed
    }

    /// <summary>
    /// Indicates the states of file convert.
    /// </summary>
    public enum FileConversionStates
    {
        /// <summary>
        /// Zero is the default value, so a conversion state never set reads as None.
        /// </summary>
        None = 0,
        Unstarted,
        /// <summary>
        /// Analyzing comes before Converting, so a conversion passes through an analysis stage
        /// first.
        /// </summary>
        Analyzing,

        /// <summary>
        /// Start converting file.
        /// </summary>
        Converting,

        /// <summary>
        /// Indicates the process is completed successfully.
        /// </summary>
        Completed,

        /// <summary>
        /// Indicates the process is aborted,because of exception.
        /// </summary>
        Aborted,

        /// <summary>
        /// Indicates the process is cancelled, because of user action.
        /// </summary>
        Cancelled,

        // Names the callers use for the states above.
        Idle = None, Preparing = Unstarted, Canceled = Cancelled, Error = Aborted
    }
}
