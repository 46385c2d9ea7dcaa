namespace ElvaRia.Upload.Accelerate
{
    public static class FileUploaderFactory
    {
        /// <summary>
        /// Leaves ReuploadIfExists at the converter's own default, which the overload below sets
        /// explicitly.
        /// </summary>
        public static IFileUploader CreateVideoFileUploaderToAzure(System.IServiceProvider parentProvider)
        {
            return new Controllers.VideoFileUploaderToAzure(parentProvider);
        }

        /// <summary>
        /// Creates the video file uploader to azure.
        /// </summary>
        /// <param name="parentProvider">The parent provider.</param>
        /// <param name="reuploadIfExists">true if it should overwrite existing file. Otherwise, false.</param>
        public static IFileUploader CreateVideoFileUploaderToAzure(System.IServiceProvider parentProvider, bool reuploadIfExists)
        {
            // When true, a file already in storage is overwritten; when false, the uploader's own
            // handling of existing files applies.
            return new Controllers.VideoFileUploaderToAzure(parentProvider) { ReuploadIfExists = reuploadIfExists };
        }
    }
}
