/*
 * Compares each synchronised local video against the signature saved at its last sync, and pushes
 * changed or unsigned records to ElvaRia Online while reporting progress through the shared status
 * displayer. Run loads the library content once into a CvdbReaderFromDataSet, then opens one
 * ClkPackage per video id from that loaded content. A record is re-signed only when the remote
 * sync returns the same non-empty guid that was stored before the sync, and the number of such
 * records drives the final message. The process-wide ClkPackage.AttachedFile.GetMissingFileInfo
 * flag is switched off for the whole run and restored in the finally block, even on abort.
 */
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Forms.Controller.Database;
using ElvaRia.Upload.Forms.Interface;
using ElvaRia.Upload.Forms.Models;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;
using System;
using System.Collections.Generic;

namespace ElvaRia.Upload.Forms.Controller
{
    /// <summary>
    /// Checks each synchronised local video against the signature saved at its last sync. The
    /// record is pushed to ElvaRia Online when they differ or when no signature was saved.
    /// </summary>
    internal class DataSyncController : ProcedureControllerBase
    {
        private System.ComponentModel.IContainer components;

        #region for the Component designer

        public DataSyncController(IServiceProvider parentProvider) : base(parentProvider) { }

        #endregion


        /// <summary>
        /// Runs the whole check inside one try: any exception not handled per record ends the run
        /// through OnProcedureAborted, so Result.Successful is set only after every video has been
        /// visited.
        /// </summary>
        protected override void Run()
        {
            ITransitStatusDisplayer status = this.GetService<ITransitStatusDisplayer>();
            // Kept so the finally block can put the flag back to the caller's value, whether the
            // run finishes or aborts.
            bool prevPkgMode = ClkPackage.AttachedFile.GetMissingFileInfo;

            try
            {
                this.OnProcedureStarted(EventArgs.Empty);

                base.Result.Reset(); // make sure that the caller can distinguish between successful or externally forced a abort.

                // Switched off before any package is read, so every ReadLibraryRecord call in the
                // loop runs with it off.
                ClkPackage.AttachedFile.GetMissingFileInfo = false;

                status.Message = "Getting existing ElvaRia Online videos...";
                status.Progress = 0;
                status.Status = TransitStatus.Initializing;
                
                RecordSyncManager syncMgr = this.GetService<RecordSyncManager>();

                using (var crs = new LibraryCollectionReader())
                using (var reader = new CvdbReaderFromDataSet())
                {
                    status.Status = TransitStatus.Normal;

                    // Only ids are fetched here, and n is fixed before the loop; an empty list
                    // skips the loop and ends with the "no change found" message.
                    List<int> localList = crs.GetSyncVideoList(); // Get a list of ElvaRia Online data
                    int n = localList.Count;

                    // Prepare content cache.
                    status.Message = "Loading library content...";
                    reader.BinaryDirPath = CvState.BinaryDataDirPath;
                    reader.LocalCacheDirPath = CvState.CacheDataDirPath;
                    // The content is loaded before the loop so each per-video ReadLibraryRecord
                    // below reads from this reader; both readers therefore have to stay open until
                    // the loop ends.
                    reader.LoadLibraryContent(crs.DataSource); // load all library contents.

                    int changeCount = 0;
                    for (int i = 0; i < n; ++i)
                    {
                        int videoId = localList[i];
                        String message = "Checking changes in ElvaRia Publisher against ElvaRia Online: " + (i + 1) + "/" + n;
                        status.Message = message;

                        using (var package = new ClkPackage())
                        {
                            package.ContentCacheRequired = false; // not required since we are going to read.
                            package.ReadLibraryRecord(videoId, reader); // No content is required at this moment.

                            /* We need to check if the remote ElvaRia Online content has been changed
                             * by other ElvaRia Publisher.
                            */
                            bool recordChanged = false;
                            // An ID of zero or less means no record could be read for this video
                            // id; it is logged and skipped, and it is not counted.
                            if (package.ID > 0) // Get the old signature.
                            {
                                string liveSignature = package.MetaValue;
                                string storedSignature = syncMgr.GetRecordSyncMetaValue(package.ID);
                                // A blank or missing stored signature counts as a change, so a
                                // record that was never signed is pushed.
                                if (string.IsNullOrWhiteSpace(storedSignature) == false)
                                {
                                    // The comparison ignores case, so signatures that differ only
                                    // in letter case count as unchanged.
                                    if (liveSignature.Equals(storedSignature, StringComparison.OrdinalIgnoreCase) == false)
                                    {
                                        status.Message = string.Format("Changes found at title, {0}", package.Title);
                                        recordChanged = true;
                                    }
                                }
                                else
                                {
                                    status.Message = string.Format("Cannot find sync status for a title, {0}", package.Title);
                                    recordChanged = true;
                                }

                                if (recordChanged)
                                {
                                    status.Message = string.Format("Synchronising {0} with ElvaRia Online...", package.Title);
                                    try
                                    {
                                        // Read before syncing so the guid returned by the sync can
                                        // be matched against the one already on record.
                                        Guid prevGuid = syncMgr.GetVideoGuid(package.ID);

                                        var currGuid = syncMgr.SyncRecordToRemoteDatabase(package); // obsolete object might be returned if it has received. must check guid.
                                        // Both tests must pass; with an empty or different guid
                                        // the stored signature is left as it was, so the next run
                                        // sees the same mismatch and pushes the record again.
                                        if (currGuid != Guid.Empty && currGuid == prevGuid) // match.
                                        {
                                            status.Message = string.Format("Content, {0}, is synchronised.", package.Title);

                                            // Storing the live signature makes the next run find
                                            // both signatures equal; the change is counted only if
                                            // the save reports success.
                                            if (syncMgr.SaveRecordSyncInfo(package.ID, liveSignature))
                                            {
                                                ++changeCount;
                                            }
                                        }
                                        else // Let's not terminate here due to one of the ElvaRia content failure.
                                        {
                                            status.Message = string.Format("Could not synchronise content, {0}", package.Title);
                                            LoggerManager<CvLogger>.RecordMessage(null, string.Format("Failed to synchronise the content to ElvaRia Online. Title: {0}", package.Title), "{A955E846-B47A-465C-AB98-DFB4FF186EBC}");
                                        }
                                    }
                                    catch (LibraryRecordException ex)
                                    {
                                        // A LibraryRecordException for this record is logged and
                                        // the loop moves on to the next video; any other exception
                                        // leaves this try and aborts the whole run.
                                        LoggerManager<CvLogger>.RecordMessage(ex, string.Format("Failed to generate the content checksum. Title: {0}", package.Title), "{C5683E08-6700-4945-A2CC-576F3BB11672}");
                                    }
                                }
                            }
                            else
                            {
                                string message2 = string.Format("Cannot find the content from database with Id {0}.", videoId);
                                status.Message = message2;
                                LoggerManager<CvLogger>.RecordMessage(null, message2, "{70896A6E-94F0-4AE3-A9EB-7D1F2F3ADDCA}");
                            }
                        }

                        // Progress is the share of videos visited: with n = 4, the third video (i
                        // = 2) sets 75. When n = 0 the loop never runs, so this division is never
                        // reached.
                        status.Progress = (i + 1) * 100d / n; 
                    } // for each local video

                    string statusMessage = "Your library has been successfully synchronised with ElvaRia Online.";
                    // The suffix follows changeCount: 0 gives "(no change found)", 1 gives "(found
                    // 1 change)" and 5 gives "(found 5 changes)".
                    if (changeCount == 0)
                    {
                        statusMessage = String.Format("{0} (no change found)", statusMessage);
                    }
                    else if (changeCount == 1)
                    {
                        statusMessage = String.Format("{0} (found 1 change)", statusMessage);
                    }
                    else if (changeCount > 1)
                    {
                        statusMessage = String.Format("{0} (found {1} changes)", statusMessage, changeCount);
                    }
                    status.Message = statusMessage;
                    LoggerManager<CvLogger>.RecordMessage(null, statusMessage, "{8BB750E3-F71C-487A-8DD7-C1126CB317A1}");
                }

                // Reached only when the loop ended without an exception escaping it.
                Result.Successful = true;

                this.OnProcedureFinished(EventArgs.Empty);
                return;
            }
            catch (Exception ex)
            {
                // Result.Successful is not set on this path, so it keeps the value Reset gave it.
                this.OnProcedureAborted(new CvEventArgs { Exception = ex });
                return;
            }
            finally
            {
                ClkPackage.AttachedFile.GetMissingFileInfo = prevPkgMode;
            }

        } // Run ()



        #region Dispose
        /// <summary>
        /// Disposes the designer container only when called from Dispose() and only if it was
        /// created, then lets the base class release its own resources.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }


        #endregion


        #region Windows Form Designer generated code

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
        }

        #endregion
    } // DataSyncController
} // ElvaRia.Upload.Forms.Controller
