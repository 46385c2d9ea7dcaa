using System.ServiceModel;

namespace ElvaRia.Library.Components.Client.Controllers
{
    /// <summary>
    /// WCF contract of the library server's remote database and binary-deletion service.
    /// </summary>
    [ServiceContract]
    public interface ILibraryServerService
    {
        [OperationContract]
        bool IsBinaryDeletionEnabled();

        [OperationContract]
        bool IsRecordBinaryReadyToDelete(int id);

        [OperationContract]
        bool IsRecordBinaryDeleted(int id);

        /// <summary>ids: comma-separated record ids such as "3,17,42", or null for all.</summary>
        [OperationContract]
        void BeginBinaryDeletion(string ids);

        [OperationContract]
        void EndBinaryDeletion();

        [OperationContract]
        LibraryContentDeletionState GetBinaryDeletionStatus();

        [OperationContract]
        LibraryContentDeletionRecordResult GetBinaryDeletionRecordResult(int id);

        [OperationContract]
        int[] GetBinaryDeletionProcessedRecordIds(int count);

        [OperationContract]
        void ResetBinaryDeletionChaptersFailedStatus();

        [OperationContract]
        DatabaseCategoryResult GetDatabaseCategory(int id);

        [OperationContract]
        DatabaseCategoryResult GetDatabaseCategoryChildCategories(int id);

        [OperationContract]
        DatabaseCategoryResult GetDatabaseCategoryChildVideos(int id);

        [OperationContract]
        DatabaseRecordResult GetDatabaseRecord(int id);

        [OperationContract]
        DatabaseRecordResult GetDatabaseRecordChapters(int id);

        [OperationContract]
        DatabaseChapterResult GetDatabaseChapter(int id);
    }
}
