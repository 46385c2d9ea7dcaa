namespace ElvaRia.Library.Components
{
    /// <summary>
    /// Delete and BeginDeletion take object state, matching Action&lt;object&gt;, so either can be
    /// passed straight to ILibraryScheduler.Add.
    /// </summary>
    public interface ILibraryContentDeleter
    {
        bool IsBinaryDeletionEnabled();

        LibraryContentDeletionState GetState();

        /// <summary>
        /// Gets all processed RecordIds.
        /// </summary>
        /// <param name="count"></param>
        /// <returns></returns>
        int[] GetProcessedRecordIds(int count);

        /// <summary>
        /// Delete all expected record files
        /// </summary>
        void Delete(object state);

        void BeginDeletion(object state);

        void EndDeletion();

        bool IsBinaryReadyToDelete(int recordId);

        bool IsBinaryDeleted(int recordId);

        LibraryContentDeletionRecordResult GetDeletionResult(int recordId);

        void ResetFailedStatus();
    }
}
