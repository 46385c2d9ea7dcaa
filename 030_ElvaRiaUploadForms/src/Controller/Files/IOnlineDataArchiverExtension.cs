/*
 * Hands a file to the registered online data archiver by first copying it to a new temp file with
 * the same extension. The request carries the copy's URI, not the original path. It also holds the
 * given checksum and encryption flag, the copy's size in bytes and its absolute file URI, and the
 * target location. The provider must supply CvTempFileController and IOnlineDataArchiver.
 */
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Data;
using ElvaRia.Upload.Forms.Models;
using ElvaRiaPackageUtil;
using System;
using System.IO;

namespace ElvaRia.Upload.Forms.Controller.Files
{
    static class IOnlineDataArchiverExtension
    {
        public static void ArchiveFile(
            this IServiceProvider parentProvider,
            string filePath,
            bool fileEncrypted,
            Guid checksum,
            DataLocations location)
        {
            string uriStr = parentProvider.GetService<CvTempFileController>().GetTempFile(
Path.GetExtension(filePath),
                moveToRecycleWhenReturn: false);
            File.Copy(filePath, uriStr, overwrite: true);

            IOnlineDataArchiver archiver = parentProvider.GetService<IOnlineDataArchiver>();
            OnlineDataArchivePara para = new OnlineDataArchivePara
            {
                Source = new LibraryDataInfo
                {
                    Checksum = checksum,
                    Encrypted = fileEncrypted,
                    Size = new FileInfo(uriStr).Length,
                    Uri = new Uri(new FileInfo(uriStr).FullName)
                },
                TargetLocation = location
            };
            archiver.ArchiveData(para);
        }
    }
}
