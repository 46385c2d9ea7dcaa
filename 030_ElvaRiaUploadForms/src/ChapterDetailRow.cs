/*
 * Shows one chapter's upload state as a six-cell table row and keeps the row in step with a bound
 * IChapterInfo. Setting ChapterDetails moves the PropertyChanged subscription from the old object
 * to the new one, then runs a full refresh. The refresh calls the change handler with null event
 * args, so every cell is rewritten. Later change events name one property, and the handler updates
 * only the matching cell before returning. Stage and Status values become fixed messages, and the
 * indicator and status cells share a tooltip built from the log file path or the description.
 */
using System;
using System.ComponentModel;
using System.Drawing;
using System.IO;
using System.Linq;
using System.Threading;
using XPTable.Models;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Forms.Interface;
using ElvaRia.Upload.Forms.Models;
using ElvaRiaPackageUtil.Log;

namespace ElvaRia.Upload.Forms
{
    // This class is the row of the Web Link and Upload 
    // windows that shows the data of the current 
    // upload, logs and information
    internal class ChapterDetailRow: Row
    {
        #region Members

        /// <summary>
        /// The constructor adds the cells in field order, so the table's columns see them by
        /// position 0 to 5: status image, number, title, progress, status text and indicator.
        /// </summary>
        private readonly Cell                   _hdlCellStatusImage;
        private readonly Cell                   _hdlCellNumber;
        private readonly Cell                   _hdlCellTitle;
        private readonly Cell                   _hdlCellProgress;
        private readonly Cell                   _hdlCellStatus;
        private readonly Cell                   _hdlCellIndicator;
        /// <summary>
        /// The row's current data source; the row listens to its PropertyChanged for as long as it
        /// is set here.
        /// </summary>
        private IChapterInfo                    _chapterDetails;

        #endregion

        #region Attributes

        protected Image Image
        {
            get { return _hdlCellStatusImage?.Image; }
            set { _hdlCellStatusImage.Image = value; }
        }

        protected int Number
        {
            // The setter stores an int and the getter reads it back by parsing its string form; an
            // unset cell reads as 0.
            get { return _hdlCellNumber?.Data == null ? 0 : int.Parse(_hdlCellNumber.Data.ToString()); }
            set { if (_hdlCellNumber != null) _hdlCellNumber.Data = value; }
        }

        protected string Title
        {
            get { return _hdlCellTitle == null ? string.Empty : _hdlCellTitle.Text; }
            set { if (_hdlCellTitle != null) _hdlCellTitle.Text = value; }
        }

        protected int Progress
        {
            get { return _hdlCellProgress?.Data == null ? 0 : int.Parse(_hdlCellProgress.Data.ToString()); }
            set { if (_hdlCellProgress != null) _hdlCellProgress.Data = value; }
        }

        protected string Status
        {
            get { return _hdlCellStatus == null ? string.Empty : _hdlCellStatus.Text; }
            set { if (_hdlCellStatus != null) _hdlCellStatus.Text = value; }
        }

        protected Image Indicator
        {
            get { return _hdlCellIndicator?.Image; }
            set { _hdlCellIndicator.Image = value; }
        }

        public IChapterInfo ChapterDetails
        {
            get { return _chapterDetails; }
            // Assigning the same instance again does nothing, so the handler is not attached twice
            // and no refresh runs. A different instance, or null, first detaches the handler from
            // the old one. With null nothing new is attached, and the cells keep their last
            // values.
            set
            {
                // Update _chapterDetails
                if (!ReferenceEquals(_chapterDetails, value))
                {
                    // Stop event notification
                    UnregisterChapterDetails();
                    // Update Data
                    _chapterDetails = value;
                    // Start event notification
                    RegisterChapterDetails();
                }
            }
        }

        #endregion

        #region Initialization and Disposing

        internal ChapterDetailRow()
        {
            // Initialize Cell Data
            _hdlCellStatusImage = new Cell();
            Cells.Add(_hdlCellStatusImage);
            _hdlCellNumber = new Cell();
            Cells.Add(_hdlCellNumber);
            _hdlCellTitle = new Cell();
            Cells.Add(_hdlCellTitle);
            _hdlCellProgress = new Cell();
            Cells.Add(_hdlCellProgress);
            _hdlCellStatus = new Cell();
            Cells.Add(_hdlCellStatus);
            _hdlCellIndicator = new Cell();
            Cells.Add(_hdlCellIndicator);
        }

        /// <summary>
        /// The finalizer disposes the status, progress, title, number and indicator cells when the
        /// row is collected.
        /// </summary>
        ~ChapterDetailRow()
        {
            _hdlCellStatus?.Dispose();
            _hdlCellProgress?.Dispose();
            _hdlCellTitle?.Dispose();
            _hdlCellNumber?.Dispose();
            _hdlCellIndicator?.Dispose();
        }
        #endregion

        #region Methods

        private void RegisterChapterDetails()
        {
            // ThreadAbortException is caught without output, and other exceptions only reach the
            // console. A failing refresh therefore leaves partly updated cells instead of throwing
            // out of the ChapterDetails setter.
            try
            {
                if (_chapterDetails == null)
                    return;
                _chapterDetails.PropertyChanged += chapterDetails_PropertyChanged;
                // Events only report later changes, so the current values are pulled into the
                // cells here once.
                RefreshData();
            }
            catch (ThreadAbortException)
            {
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }
        }

        private void UnregisterChapterDetails()
        {
            try
            {
                if (_chapterDetails == null)
                    return;
                _chapterDetails.PropertyChanged -= chapterDetails_PropertyChanged;
            }
            catch (ThreadAbortException)
            {
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }
        }

        /// <summary>
        /// Null event args mean a full refresh: each block runs in turn, top to bottom. A named
        /// property runs only its own block and then returns. For example, "Title" copies the title
        /// and stops before the progress block. Property names not listed here change nothing.
        /// </summary>
        private void chapterDetails_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            try
            {
                // Sub function which handles the data changes
                if (e == null || e.PropertyName == "Number")
                {
                    // Comparing before assigning avoids rewriting a cell whose value has not
                    // changed.
                    if (Number != _chapterDetails.Number)
                        Number = _chapterDetails.Number;
                    if (e != null)
                        return;
                }
                if (e == null || e.PropertyName == "Title")
                {
                    if (Title != _chapterDetails.Title)
                        Title = _chapterDetails.Title;
                    if (e != null)
                        return;
                }
                if (e == null || e.PropertyName == "Progress")
                {
                    // The chapter's Progress is cast to int both for the comparison and for the
                    // cell value.
                    if (Progress != (int)_chapterDetails.Progress)
                        Progress = (int)_chapterDetails.Progress;
                    if (e != null)
                        return;
                }
                // Stage and Status feed one message, so a change to either rebuilds it from both
                // current values.
                if (e == null || e.PropertyName == "Stage" || e.PropertyName == "Status")
                {
                    UpdateStageStatus();
                    if (e != null)
                        return;
                }
                if (e == null || e.PropertyName == "Indicator")
                {
                    if (!ReferenceEquals(Indicator, _chapterDetails.Indicator))
                        Indicator = _chapterDetails.Indicator;
                    SetIndicatorToolTipMessage(_chapterDetails);
                    if (e != null)
                        return;
                }
                // In a full refresh this block runs after the stage message, so the Status cell
                // ends up holding the Description text.
                if (e == null || e.PropertyName == "Description")
                {
                    Status = _chapterDetails.Description;
                    SetIndicatorToolTipMessage(_chapterDetails);
                    if (e != null)
                        return;
                }
                // A log path change only affects the tooltips.
                if (e == null || e.PropertyName == "LogFilePath")
                {
                    SetIndicatorToolTipMessage(_chapterDetails);
                }
            }
            catch (ThreadAbortException)
            {
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }
        }

        private void UpdateStageStatus()
        {
            // Stage picks the message group and Status picks the message within it. A pair with no
            // case, such as MissingFile outside Conversion, leaves the Status text as it was.
            switch (_chapterDetails.Stage)
            {
                case ChapterStage.Thumbnail:
                    // Show the image generation message
                    switch (_chapterDetails.Status)
                    {
                        case ProcessStatus.Wait:
                            Status = "Preparing to create thumbnail...";
                            break;
                        case ProcessStatus.Running:
                            Status = "Creating thumbnail...";
                            break;
                        case ProcessStatus.Completed:
                            Status = "Thumbnail created";
                            break;
                        case ProcessStatus.Cancelled:
                            Status = "Thumbnail creation cancelled";
                            break;
                        case ProcessStatus.Aborted:
                            Status = "Thumbnail creation failed";
                            break;
                    }
                    break;

                case ChapterStage.Analyze:
                    // Show the analyzing message
                    switch (_chapterDetails.Status)
                    {
                        case ProcessStatus.Wait:
                            Status = "Preparing to analyse...";
                            break;
                        case ProcessStatus.Running:
                            Status = "Analysing...";
                            break;
                        case ProcessStatus.Completed:
                            Status = "Analysed";
                            break;
                        case ProcessStatus.Cancelled:
                            Status = "Analysis cancelled";
                            break;
                        case ProcessStatus.Aborted:
                            Status = "Analysis failed";
                            break;
                    }
                    break;

                case ChapterStage.Conversion:
                    // Show the transcoding message
                    switch (_chapterDetails.Status)
                    {
                        case ProcessStatus.Wait:
                            Status = "Preparing to convert...";
                            break;
                        case ProcessStatus.Running:
                            Status = "Converting...";
                            break;
                        case ProcessStatus.Completed:
                            Status = "Converted";
                            break;
                        case ProcessStatus.Cancelled:
                            Status = "Conversion cancelled";
                            break;
                        case ProcessStatus.Aborted:
                            Status = "Conversion failed";
                            break;

                        // These three statuses have messages only in the Conversion stage.
                        case ProcessStatus.MissingFile:
                            Status = "Missing chapter file";
                            break;
                        case ProcessStatus.WrongDuration:
                            Status = "Wrong chapter duration in database";
                            break;
                        case ProcessStatus.WrongFileSize:
                            Status = "Wrong chapter file size in database";
                            break;

                    }
                    break;

                case ChapterStage.Synchronization:
                    // Show the uploading message
                    switch (_chapterDetails.Status)
                    {
                        case ProcessStatus.Wait:
                            Status = "Preparing to upload...";
                            break;
                        case ProcessStatus.Running:
                            Status = "Uploading...";
                            break;
                        case ProcessStatus.Completed:
                            Status = "Uploaded";
                            break;
                        case ProcessStatus.Cancelled:
                            Status = "Upload cancelled";
                            break;
                        case ProcessStatus.Aborted:
                            const string strStatus = "Upload failed";
                            // Empty text always becomes "Upload failed". Existing text containing
                            // "cancelled" or "cannot", in any letter case, is kept. For example,
                            // "Upload cancelled" survives an abort, while "Uploading..." becomes
                            // "Upload failed".
                            if (string.IsNullOrEmpty(Status))
                            {
                                Status = strStatus;
                            }
                            else
                            {
                                var strCancelled = Status.ToLower();
                                if (!strCancelled.Contains("cancelled") && !strCancelled.Contains("cannot"))
                                    Status = strStatus;
                            }
                            break;
                    }
                    break;
            }
        }

        private void RefreshData()
        {
            // Null event args make the handler run every block; the handler never reads the
            // sender.
            chapterDetails_PropertyChanged(_chapterDetails, null);
        }

        /// <summary>
        /// Builds one hint and puts it on both the indicator and status cells. An existing log file
        /// gives a double-click note. A log path that is not on disk gives a generic conversion
        /// error. No path gives the description. An empty or null result leaves both tooltips
        /// unchanged.
        /// </summary>
        private void SetIndicatorToolTipMessage(IChapterInfo chapterInfo)
        {
            if (chapterInfo == null)
                return;

            string strHintMsg = null;

            if (!string.IsNullOrEmpty(chapterInfo.LogFilePath))
            {
                if (File.Exists(chapterInfo.LogFilePath))
                {
                    // strHintMsg is still null here, so the interpolation yields only the
                    // parenthesized note.
                    strHintMsg = $"{strHintMsg}(Double-click the error icon to open a detailed log of the conversion process, which has failed.)";
                }
                else
                {
                    strHintMsg = "Error occurred while converting this video.\r\n";
                }
            }
            else
            {
                strHintMsg = chapterInfo.Description;
            }

            if (string.IsNullOrEmpty(strHintMsg))
                return;
            // Tooltips are assigned only when the text differs from what is already set.
            if (_hdlCellIndicator.ToolTipText != strHintMsg)
                _hdlCellIndicator.ToolTipText = strHintMsg;
            if (_hdlCellStatus.ToolTipText != strHintMsg)
                _hdlCellStatus.ToolTipText = strHintMsg;
        }

        #endregion
    }
}
