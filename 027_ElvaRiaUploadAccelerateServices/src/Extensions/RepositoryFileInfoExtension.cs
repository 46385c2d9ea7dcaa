/*
 * Builds a LibraryOnlineFileInfo from a RepositoryFileInfo. Both the location and the local cache
 * location are converted to resolutions. Files from the encrypted package repository are flagged
 * as encrypted. A missing id is derived from the file name by GetChapterId.
 */
using System;
using ElvaRia.Upload.Accelerate.DataContracts;
using ElvaRia.Upload.Accelerate.Extensions;
using ElvaRia.Upload.Components.Controller.Database;

namespace ElvaRia.Upload.Accelerate.Services.Extensions
{
    static class RepositoryFileInfoExtension
    {
        public static LibraryOnlineFileInfo ConvertToRemoteFileInfoOnline(this RepositoryFileInfo repositoryFile)
        {
            Guid checkSum = repositoryFile.Checksum;
            FileResolutions resolution = repositoryFile.Location.ConvertToResolution();
            int id = repositoryFile.Id;
            // A zero or negative id is replaced by the number in the file name; for example a path
            // ending in 42.mp4 gives 42.
            if (id <= 0)
                id = GetChapterId(repositoryFile.FilePath);
                
            long size = repositoryFile.Size;
            // The path must be a form Uri accepts as absolute, such as a rooted local path;
            // otherwise the constructor throws and no info is returned.
            Uri uri = new Uri(repositoryFile.FilePath);

            bool encrypted = false;
            if (repositoryFile.RepositoryType == RepositoryTypes.EncryptedPackageFileRepository)
                encrypted = true;
            LibraryOnlineFileInfo fileInfo = new LibraryOnlineFileInfo
                                                 {
                                                     Checksum = repositoryFile.Checksum,
                                                     Resolution = resolution,
                                                     LocalCacheResolution =
                                                         repositoryFile.LocalCacheLocation.ConvertToResolution(),
                                                     Id = id,
                                                     Size = size,
                                                     Uri = uri,
                                                     Encrypted = encrypted,
                                                     Duration = repositoryFile.Duration
                                                 };
            return fileInfo;
        }

        private static int GetChapterId(string filePath)
        {
            string filename = System.IO.Path.GetFileNameWithoutExtension(filePath);
            int result = 0;
            // TryParse leaves result at 0 when the name is not a whole number or does not fit in
            // an int, so such files get id 0.
            int.TryParse(filename, out result);
            return result;
        }
    }
}
