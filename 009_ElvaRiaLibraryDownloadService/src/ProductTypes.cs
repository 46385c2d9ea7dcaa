/*
 * Product kinds numbered 1 to 3 with 0 as Unknown; RecordContent keeps the value as a plain int,
 * while RecordTransaction and IRecordManager.UpdateRecord use the enum.
 */
namespace ElvaRia.Library.DownloadService
{
    public enum ProductTypes
    {
        /// <summary>
        /// Unknown, 0, is what an unset enum field holds.
        /// </summary>
        Unknown = 0,
        MediaStore = 1,
        Exchange = 2,
        Workspace = 3,

        // Other names of the same three products.
        HostedCollection = MediaStore,
        Video = MediaStore,
        DigitalService = MediaStore,
        CurriculumLibrary = MediaStore,
        ArchivedSessions = MediaStore,
        MasterVideo = Exchange,
        Presentation = Exchange,
        LectureApp = Exchange,
        PublicWorkspace = Workspace,
        ElvaRiaWorkspace = Workspace,
        Worksapce = Workspace,
        UploadedFiles = Workspace,
        CloudService = Workspace
    }
}
