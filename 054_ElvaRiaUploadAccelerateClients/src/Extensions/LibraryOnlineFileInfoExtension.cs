using System;
using System.IO;
using ElvaRia.Upload.Accelerate.DataContracts;

namespace ElvaRia.Upload.Accelerate.Clients.Extensions
{
    internal static class LibraryOnlineFileInfoExtension
    {
        /// <summary>
        /// The repository file a host handed out (the reverse of the host's conversion): the file
        /// path is the URI's local path, the resolutions map to locations by number, an encrypted
        /// file comes from an encrypted package. Its data comes from streamCreator.
        /// </summary>
        public static RepositoryFileInfo ConvertToRepositoryFileInfo(this LibraryOnlineFileInfo fileInfo, Func<Stream> streamCreator)
        {
            return new RepositoryFileInfo
            {
                Id = fileInfo.Id,
                Checksum = fileInfo.Checksum,
                Size = fileInfo.Size,
                FilePath = fileInfo.Uri == null ? null : fileInfo.Uri.LocalPath,
                Location = fileInfo.Resolution.ConvertToDataLocation(),
                LocalCacheLocation = fileInfo.LocalCacheResolution.ConvertToDataLocation(),
                RepositoryType = fileInfo.Encrypted ? RepositoryTypes.EncryptedPackageFileRepository : RepositoryTypes.Library,
                Duration = fileInfo.Duration,
                StreamCreator = streamCreator
            };
        }
    }
}
