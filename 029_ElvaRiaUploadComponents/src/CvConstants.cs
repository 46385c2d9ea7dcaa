namespace ElvaRia.Upload.Components
{
    internal class CvConstants
    {
        /// <summary>
        /// Default value of home cache enable/disable flag
        /// </summary>
        public const int HOME_CACHE_ENABLED_DEFAULT = 1;

        /// <summary>
        /// The maximum number of client connection the pipe server would accept
        /// </summary>
        public const int PIPE_SERVER_CAPACITY = 9;

        /// <summary>
        /// The Pipe data buffer size
        /// </summary>
        public const int PIPE_DATA_BUFFER_SIZE = 4096;

        /// <summary>
        /// The time to check whether there is any new pipe connection
        /// </summary>
        public const int SERVER_CLEAN_INTERVAL = 60000;

        /// <summary>
        /// The maximum number of client-pipe connection for one client
        /// </summary>
        public const int MAX_NUM_CONNECTION_TO_PIPE = 1;

        public const string DISABLE_ONLINE_VIDEO_AUTO_PLAY = "DisableOnlineVideoAutoPlay";

        /// <summary>
        /// The maximum size of the resource file that are able to sync to CvDms
        /// </summary>
        public const int MAX_SYNC_RESOURCE_SIZE = 10 * 1048576; // 10MB
    }
}
