namespace ElvaRia.Upload.Forms.Models
{
    /// <summary>
    /// The values are powers of two but carry no [Flags] attribute. Thumbnail is 1, so a default of
    /// 0 names no stage.
    /// </summary>
    public enum ChapterStage
    {
        /// <summary>
        /// Indicates the stage of generating thumbnails for this chapter.
        /// </summary>
        Thumbnail = 1,
        /// <summary>
        /// Indicates the stage of analyzing the content to get duration and resolution information.
        /// </summary>
        Analyze = 2,
        /// <summary>
        /// Indicates the stage of converting the content.
        /// </summary>
        Conversion = 4,
        /// <summary>
        /// Indicates the stage of synchronizing the converted data.
        /// </summary>
        Synchronization = 8,
    }
}
