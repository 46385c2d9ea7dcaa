/*
 * Uploads a package's attached resource files as a thread-pool process task. BeginProcessTask
 * clears the stop flag and runs UploadResources, which requires four services and then walks the
 * resources in order. Each resource with a checksum is checked online and skipped if it is already
 * present, missing on disk or over its size limit; otherwise it is uploaded synchronously before
 * the next one is looked at. Progress goes only to the displayer, and a stop request is noticed
 * only after the whole loop ends.
 */
using ElvaRia.Upload.Components.Controller;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Controller.Files;
using ElvaRiaPackageUtil;
using System;
using System.IO;

namespace ElvaRia.Upload.Components.Net.Upload
{
    public class RecordResourceUploader : ProcessControllerInThreadPool
    {
        private bool disposed = false;
        private bool stopping = false;

        protected override void Dispose(bool disposing)
        {
            if (!disposed)
            {
            }
            base.Dispose(disposing);
        }

        protected override void BeginProcessTask()
        {
            // Cleared on each start so an earlier stop request does not cancel this run.
            stopping = false;
            UploadResources();
        }

        protected override void EndProcessTask()
        {
            stopping = true;
        }

        public RecordResourceUploader(IServiceProvider parentProvider)
            : base(parentProvider)
        {
            stopping = false;

            var displayer = this.GetService<IDisplayer>();
            if (displayer == null)
            {
                services.AddService(typeof(IDisplayer), new EmptyIDisplayer());
            }
        }

        private void UploadResources()
        {

            if (this.GetService<ClkPackage>() == null)
            {
                throw (new Exception("no package info is provided."));
            }

            if (this.GetService<FileSyncManager>() == null)
            {
                throw (new Exception("no file sync manager is provided."));
            }

            if (this.GetService<FileSyncController>() == null)
            {
                throw (new Exception("no file sync controller is provided."));
            }

            if (this.GetService<CvTempFileController>() == null)
            {
                throw (new Exception("no temp file controller is provided."));
            }

            //Upload Resources
            UploadResourceFiles();

            // Checked only after every resource was processed; the loop itself never looks at the
            // flag.
            if (stopping)
            {
                throw (new OperationCanceledException());
            }
        }

        private void UploadResourceFiles()
        {
            var displayer = this.GetService<IDisplayer>();
            var clkPkg = this.GetService<ClkPackage>();

            // A null or empty resource list is reported and is not treated as an error.
            if (clkPkg.Resources == null || clkPkg.Resources.Count <= 0)
            {
                displayer.Message = string.Format("No resource file ({0}).", clkPkg.Title);
                return;
            }

            var fileSync = this.GetService<FileSyncManager>();
            foreach (var res in clkPkg.Resources)
            {
                // Resources without a checksum are skipped silently; the checksum must be Guid
                // text, because new Guid throws FormatException otherwise and ends the whole loop.
                if (!String.IsNullOrEmpty(res.Checksum))
                {
                    var attachedFileItem = new Guid(res.Checksum);

                    displayer.Message = string.Format("Checking resource file online status ({0})...", res.Title);
                    // The online check runs before the local file is looked for, so a resource
                    // already online is skipped even if its local file is gone.
                    var isResourceOnline = fileSync.ResourceSync(attachedFileItem, res.Path,true);

                    if (isResourceOnline)
                    {
                        displayer.Message = string.Format("Resource file online ({0})", res.Title);
                        continue;
                    }

                    //this resource is not online

                    if (String.IsNullOrEmpty(res.Path) || !File.Exists(res.Path))
                    {
                        displayer.Message = string.Format("Unable to find resource file ({0}, {1})", res.Title, res.Path);
                        continue;
                    }

                    //upload this resource at-a-time

                    var fi = new FileInfo(res.Path);

                    const int maxKb = 10; //a default 10MB limit on mp3 file size
                    // The extension is lowercased first, so .MP3 counts too. Limits are in bytes:
                    // mp3 files may be up to 10*1024*1024 = 10,485,760, and other files up to
                    // 20*1024*1024 = 20,971,520. A file exactly at the limit passes because the
                    // test is strictly greater.
                    if (fi.Extension.ToLower() == ".mp3")
                    {
                        if (fi.Length > maxKb*1024*1024)
                        {
                            displayer.Message = string.Format("File size is too large, i.e. greater than {0}MB.", maxKb);
                            continue;
                        }
                    }
                    else if (fi.Length > 20*1024*1024)
                    {
                        displayer.Message = string.Format("File size is too large, i.e. greater than {0}MB.", 20);
                        continue;
                    }

                    displayer.Message = string.Format("Uploading resource file({0})...", res.Title);
                    var fileSyncController = this.GetService<FileSyncController>();
                    // An exception from this upload is not caught, so it leaves UploadResources
                    // and the remaining resources are not tried.
                    fileSyncController.SyncResourceFile(attachedFileItem, res.Path);
                    displayer.Message = string.Format("Resource file({0}) uploaded.", res.Title);
                }
            }
        }
    }
}
