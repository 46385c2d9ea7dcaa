/*
 * Restores a record's chapter files from backup as a background procedure. After reading the
 * record into a ClkPackage, it walks RecordInfo.Chapters. For each chapter whose backup file
 * exists, FileBackupManager restores the file by checksum; the file then moves to
 * BinaryDataDirPath\Files\<chapter id><extension>, the chapter's WMV is deleted, and the new
 * extension and size go to CV_VideoChapters. Progress and messages go to an
 * ITransitStatusDisplayer when the service provider offers one. The procedure ends by raising
 * either the finished or the aborted event.
 */
using System;
using System.ComponentModel;
using System.IO;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller;
using ElvaRia.Upload.Components.Controller.Files;
using ElvaRia.Upload.Forms.Interface;
using ElvaRiaPackageUtil;

namespace ElvaRia.Upload.Forms.Controller
{
    internal class RestoreController : ProcedureControllerBase
    {
        IContainer components;

        public RestoreController(IServiceProvider parentProvider) : base(parentProvider) { }

        protected override void Run()
        {
            // May be null, so every status update below is guarded.
            var cstStatusDisplayer = this.GetService<ITransitStatusDisplayer>();

            ElvaRia.Upload.Components.Controller.Files.FileBackupManager objFileBackupManager = null;
            ElvaRiaPackageUtil.ClkPackage objClkPkg = null;
            ElvaRiaPackageUtil.Database objElvaRiaDb = null;

            try
            {
                OnProcedureStarted(EventArgs.Empty);

                if (cstStatusDisplayer != null)
                {
                    cstStatusDisplayer.Progress = 0;
                    cstStatusDisplayer.Message = "Restoring video...";
                }

                objFileBackupManager = new FileBackupManager();
                objClkPkg = new ClkPackage();
                // The package supplies each chapter's checksum and ID, so it must be read before
                // the loop.
                ModelInitializer.ReadRecord(this, objClkPkg, RecordInfo.ID);

                objElvaRiaDb = new ElvaRiaPackageUtil.Database(CvState.DatabaseFilePath);

                foreach (var objChapter in RecordInfo.Chapters)
                {
                    if (!string.IsNullOrEmpty(objChapter.Value.BackupFilePath) && File.Exists(objChapter.Value.BackupFilePath))
                    {
                        if (cstStatusDisplayer != null) cstStatusDisplayer.Message = string.Format("Restoring Chapter {0}: {1}...", objChapter.Value.Number, objChapter.Value.Title);

                        // Chapter numbers start at 1 and index the package's chapter list, so the
                        // package must list chapters in number order; number 3 reads element 2.
                        var objClkChapter = objClkPkg.Chapters[objChapter.Value.Number - 1];
                        var strFilePath = objFileBackupManager.ResotreFile(objClkChapter.Checksum, true);
                        var strDestinationFilePath = string.Format("{0}{1}{2}{3}", CvState.BinaryDataDirPath, @"Files\", objClkChapter.ID,
                                                                   Path.GetExtension(strFilePath));

                        // File.Move fails when the destination exists, so any earlier file there
                        // is deleted first.
                        CvFileController.DeleteFileIfExists(strDestinationFilePath);
                        File.Move(strFilePath, strDestinationFilePath);

                        // The encoding leaves the chapter file where it was and makes its WMV
                        // apart (ModelInitializer.GetWmvFilePath); that WMV goes once the move
                        // succeeds, so the record no longer reads as encoded.
                        CvFileController.DeleteFileIfExists(ModelInitializer.GetWmvFilePath(objClkChapter.Checksum));

                        objClkChapter.Path = strDestinationFilePath;

                        var objFileInfo = new FileInfo(strDestinationFilePath);

                        // The size is stored in whole kilobytes, truncated: 1,500,000 bytes gives
                        // 1464. Single quotes in the extension are doubled for the SQL literal.
                        string strSqlQuery =
                            string.Format(
                                "UPDATE CV_VideoChapters SET FileExtension='{0}', FileSize={1}  WHERE ID={2};",
                                objFileInfo.Extension.Replace("'", "''"), ((int)(objFileInfo.Length / 1024)), objClkChapter.ID);

                        objElvaRiaDb.ExecuteNonQuery(strSqlQuery);

                        if (cstStatusDisplayer != null) cstStatusDisplayer.Message = string.Empty;
                    }

                    // Updated for every chapter, restored or skipped: chapter 2 of 3 gives
                    // ceil(66.67) = 67, and the last chapter gives 100 when numbers run from 1 to
                    // the count.
                    if (cstStatusDisplayer != null)
                        cstStatusDisplayer.Progress = (int)Math.Ceiling(((double)objChapter.Value.Number * 100) / (double)RecordInfo.Chapters.Count);
                }

                if (cstStatusDisplayer != null) cstStatusDisplayer.Message="Updating video database data...";
                

                if (cstStatusDisplayer != null)
                {
                    cstStatusDisplayer.Progress = 100;
                    cstStatusDisplayer.Message = "Video restored";
                }

                OnProcedureFinished(EventArgs.Empty);
            }
            catch (Exception ex)
            {
                // Any failure stops the loop, so chapters after the failing one are not restored,
                // while those already moved stay moved.
                OnProcedureAborted(new CvEventArgs { Exception = ex });
            }
            finally
            {
                // Runs on both success and failure, so the database, package and backup manager
                // are released either way.
                if (objElvaRiaDb != null) objElvaRiaDb.Dispose();
                if (objClkPkg != null) objClkPkg.Dispose();
                if (objFileBackupManager != null) objFileBackupManager.Dispose();
            }
        }

        protected override void Dispose(bool disposing)
        {
            // The container is disposed only on explicit disposal, not from a finalizer.
            if (disposing && (components != null))
            {
                components.Dispose();
            }

            base.Dispose(disposing);
        }

        #region Component Designer generated code

        private void InitializeComponent() { components = new Container(); }

        #endregion
    }
}
