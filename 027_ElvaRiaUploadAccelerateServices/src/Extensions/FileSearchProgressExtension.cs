/*
 * Copies a FileSearchProgress into a RemoteFileSearchProgress, keeping the activity text and
 * turning the last result into a LibraryOnlineFileInfo via ConvertToRemoteFileInfoOnline.
 */
using ElvaRia.Upload.Accelerate.DataContracts;

namespace ElvaRia.Upload.Accelerate.Services.Extensions
{
    static class FileSearchProgressExtension
    {
        public static RemoteFileSearchProgress ConvertToRemoteFileSearchProgress(this FileSearchProgress progress)
        {
            string activity = progress.Activity;

            LibraryOnlineFileInfo lastResult = null;
            // A null LastResult is left null instead of converted, so the remote progress may
            // carry no result.
            if(progress.LastResult != null)
                lastResult = progress.LastResult.ConvertToRemoteFileInfoOnline();

            RemoteFileSearchProgress remoteProgress = new RemoteFileSearchProgress
                                                          {
                                                              Activity = activity,
                                                              LastResult = lastResult
                                                          };
            return remoteProgress;
        }
    }
}
