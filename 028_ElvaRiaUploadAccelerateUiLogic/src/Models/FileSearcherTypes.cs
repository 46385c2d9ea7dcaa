namespace ElvaRia.Upload.Accelerate.UiLogic.Models
{
    /// <summary>
    /// IFileSearcher concrete factory's type
    /// </summary>
    enum FileSearcherTypes
    {
        /// <summary>
        /// create FileSearcher
        /// </summary>
        FileSearcher,

        /// <summary>
        /// create SyncFileSearcher
        /// </summary>
        SyncFileSearcher,
    }
}
