namespace ElvaRia.Library.Components
{
    /// <summary>
    /// GetRecordIdsByLibraryFileStatus takes a flags value, so a combination such as
    /// BinaryDeleteRequired | BinaryExists (0x05) can be passed; how combined bits match is left to
    /// the implementation.
    /// </summary>
    public interface ILibraryDataReader
    {
        /// <summary>
        /// Gets a category
        /// </summary>
        /// <returns></returns>
        LibraryCategoryData GetCategory(int categoryId);

        /// <summary>
        /// Gets child categories of the categoryId given.
        /// </summary>
        /// <param name="categoryId">If the category is -1, then it gets all root categories, if children have</param>
        /// <returns></returns>
        LibraryCategoryData[] GetChildCategories(int categoryId);

        /// <summary>
        /// Gets records of the categoryId given.
        /// </summary>
        /// <param name="categoryId"></param>
        /// <returns></returns>
        LibraryRecordData[] GetChildRecords(int categoryId);

        /// <summary>
        /// Gets records of the recordId given.
        /// </summary>
        /// <param name="recordId"></param>
        /// <returns></returns>
        LibraryRecordData GetRecord(int recordId);

        /// <summary>
        /// Gets chapters of the recordId given.
        /// </summary>
        /// <param name="recordId"></param>
        /// <returns></returns>
        LibraryChapterData[] GetChildChapters(int recordId);

        /// <summary>
        /// Gets chapters of the chapterId given.
        /// </summary>
        /// <param name="chapterId"></param>
        /// <returns></returns>
        LibraryChapterData GetChapter(int chapterId);

        /// <summary>
        /// Gets recordIds by LibraryFileStatus given.
        /// </summary>
        /// <param name="libraryFileStatus"></param>
        /// <returns></returns>
        int[] GetRecordIdsByLibraryFileStatus(LibraryFileStatus libraryFileStatus);
        

    }
}
