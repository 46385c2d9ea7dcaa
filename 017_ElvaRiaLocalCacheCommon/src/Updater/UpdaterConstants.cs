/*
 * Command-line switch names, file masks, a free-space threshold, result words and process exit
 * codes shared by the updater and whatever starts it.
 */
namespace ElvaRia.LocalCache.Common.Updater
{
    public static class UpdaterConstants
    {
        public const string CmdUpdateResult = "updater-result";

        public static string CmdXmlFeed = "-xml";
        public static string CmdTargetPath = "-target";
        public static string CmdBuildNumber = "-build";
        public static string CmdLogPath = "-log";
        public static string CmdDebugMode = "-debug";

        /// <summary>
        /// The masks are separated by '|' and FileHelper.GetFiles splits them, running one
        /// directory search per mask.
        /// </summary>
        public static string RequiredFileTypes = "*.exe|*.dll|*.deps.json|*.runtimeconfig.json";
        /// <summary>
        /// Computed in int as 512 × 1024 × 1024 = 536870912, which is within int range, and then
        /// widened to long.
        /// </summary>
        public static long MinimumFreeSpaceForUpdate = 512 * 1024 * 1024; //  512 MB

        public static class UpdateResult
        {
            public static string Succeed = "complete";
            public static string Failed = "error";
        }

        /// <summary>
        /// Zero means success, and each failure has its own negative value.
        /// </summary>
        public static class ExitCode
        {
            public static int NoError = 0;
            public static int UnknownError = -1;
            public static int ExceptionThrown = -2;
            public static int ServiceNotFound = -3;
            public static int UnrecognizedCommandArguments = -4;
            public static int UpdatePreparationFailed = -5;
            public static int AppBackupFailed = -6;
            public static int ServiceOperationFailed = -7;
            public static int DataUpdateFailed = -8;
            public static int AppUpdateFailed = -9;
        }
    }
}
