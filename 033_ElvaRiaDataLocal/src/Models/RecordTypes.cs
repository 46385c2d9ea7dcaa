namespace ElvaRia.Data.Local
{
    // The CV_Videos.ObjectTypeID and HomeStatus values that the counts of DirectLibraryDataSource
    // name (the same numbers as CvObjectType and ClkPackage.ObjectType; flags 1 and 4 as in
    // DirectLibraryOnlineManagerDataSource's syncStatus/uploadStatus).
    internal enum RecordObjectType
    {
        Video = 1,
        Audio = 3,
        LearningObject = 5,
    }

    internal enum VideoLinkType
    {
        AudioVideo = 3,
        PicVideo = 4,
    }

    internal enum WebPublishingStatus
    {
        PublishedPublic = 1,
        PublishingCompleted = 4,
    }

    internal static class Common
    {
        internal enum ObjectTypeEnum
        {
            Video = 1,
            Podcast = 6,
        }
    }
}
