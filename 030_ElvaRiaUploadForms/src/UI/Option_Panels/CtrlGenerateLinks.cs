/*
 * Hosts an option panel that lists a record's chapters in a table and starts or stops a processing
 * run for the task chosen in the shared ProcessorContext. On Load it fills the record panel, sets
 * the button and label wording for the task, adds one row per chapter, records each column's share
 * of the table width, and creates a ProcessController. The button toggles that controller between
 * running and stopped, and it stays disabled until RecordInfo raises a Status change. That Status
 * handler then restores the button and rewrites the description. The controller belongs to this
 * panel and is disposed when the panel is disposed.
 */
using System;
using System.Collections.Generic;
using System.Windows.Forms;
using System.Diagnostics;

using ElvaRia.Upload.Forms.Controller;
using ElvaRia.Upload.Forms.Models;
using ElvaRia.Upload.Components.Controller.Database;
using ElvaRia.Upload.Components.Data;
using ElvaRia.Upload.Forms.UI.Option_Panels;
using ElvaRiaPackageUtil.Log;
using XPTable.Models;
using XPTable.Events;
using System.ComponentModel;

namespace ElvaRia.Upload.Forms.UI.Option_Panels
{
    internal partial class CtrlGenerateLinks : CtrlOptionPanel
    {
        /// <summary>
        /// Button caption shown while the record's status is neither Draft, Archived nor
        /// ProductionCompleted; the handler reads this as a run being under way.
        /// </summary>
        private const string ProceedStop = "Stop";

        /// <summary>
        /// Maps each column's hash code to its width divided by the table width, so columns can be
        /// rescaled when the table is resized; stays null until Load has run
        /// InitializeTableColumnScale.
        /// </summary>
        private SortedList<int, double> _lstColumnScale;
        /// <summary>
        /// Controller for the current run; created in Load, replaced by
        /// InitializeConversionController and set to null once disposed.
        /// </summary>
        private ProcessController _hdlCtrlProcess;
        /// <summary>
        /// Caption that lets the user start a run; keeps "Start" when the task matches none of the
        /// branches in InitializeUiText.
        /// </summary>
        private string _actionText = "Start";

        #region Public Properties

        public override RecordDetails RecordInfo
        {
            get
            {
                return base.RecordInfo;
            }
            set
            {
                // The PropertyChanged handler is moved from the old record to the new one only
                // when the value actually changes, so a record never gets the handler twice
                // through this setter.
                if (RecordInfo != value)
                {
                    // Unhooking must use the old record, so it runs before base.RecordInfo is
                    // replaced.
                    UnregisterDataModel();
                    base.RecordInfo = value;
                    RegisterDataModel();
                }
            }
        }
        #endregion

        #region Constructor

        /// <summary>
        /// Passes a null parent provider to the main constructor.
        /// </summary>
        public CtrlGenerateLinks() : this(null) { }

        #endregion

        #region Initialisation

        public CtrlGenerateLinks(IServiceProvider parentProvider)
            : base(parentProvider)
        {
            InitializeComponent();
        }

        private void InitializeUiText()
        {
            ProcessorContext ctx = this.GetService<ProcessorContext>();

            try
            {
                // Home and Tablet share wording; GetDefinitionText fills in the resolution text
                // taken from the record's mobile or tablet info.
                if (ctx.Task == LinkType.ElvaRiaHome || ctx.Task == LinkType.ElvaRiaTablet)
                {
                    _actionText = "Create";

                    lblDescription.Text = string.Format(
                        "ElvaRia Online {0} version for this video has not been created. "
                        + "You can create it by pressing the \"{1}\" button.",
                        GetDefinitionText(),
                        _actionText);

                    btnProceed.Text = _actionText;
                }
                else if (ctx.Task == LinkType.ElvaRiaOnline)
                {
                    _actionText = "Sync";

                    lblDescription.Text = string.Format(
                        "The ElvaRia Online link for this content has not been generated. "
                        + "You can generate a link by pressing the \"{0}\" button below.",
                        _actionText);

                    btnProceed.Text = _actionText;
                }
                else if (ctx.Task == LinkType.ElvaRiaWireless)
                {
                    _actionText = "Sync";

                    lblDescription.Text = string.Format(
                        "The ElvaRia Wireless cache hasn't been created. "
                        + "You can create the cache files by pressing \"{0}\" button below.",
                        _actionText);

                    btnProceed.Text = _actionText;
                }
                else if (ctx.Task == LinkType.EncodingService)
                {
                    _actionText = "Encode";

                    lblDescription.Text = string.Format(
                        "This video hasn't been re-encoded into WMV format. "
                        + "You can start the encoding by pressing \"{0}\" button below.",
                        _actionText);

                    btnProceed.Text = _actionText;
                    // Only the encoding task shows the overwrite check box; for other tasks it
                    // keeps the hidden state from the designer.
                    CvUiUtil.UpdateControlVisibleStatus(chkOverwriteConvertedFiles, true);
                }
            }
            catch { }
        }

        private void InitializeConversionDetailsTable()
        {
            try
            {
                // The handler is attached here, during Load, rather than in the designer.
                tblConversionDetails.CellDoubleClick += new CellMouseEventHandler(tblConversionDetails_CellDoubleClick);
                // Adds one ChapterDetailRow per chapter, in the order the Chapters collection
                // yields its values; an empty collection leaves the table showing its no-items
                // text.
                foreach (ChapterDetails chapter in RecordInfo.Chapters.Values)
                {
                    ChapterDetailRow row = new ChapterDetailRow();
                    row.ChapterDetails = chapter;
                    tblConversionDetails.TableModel.Rows.Add(row);
                }
            }
            catch (System.Threading.ThreadAbortException) { throw; }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{DE5A6C1D-8925-4539-AF9E-F7092D637893}");
            }
        }

        private void InitializeTableColumnScale()
        {
            try
            {
                // Has to run after the table has its laid-out width, because every ratio is taken
                // against the current tblConversionDetails.Width.
                _lstColumnScale = new SortedList<int, double>();
                foreach (Column column in tblConversionDetails.ColumnModel.Columns)
                {
                    // Example: the Title column is 170 wide in a 582 wide table, so it stores 170
                    // / 582 ≈ 0.292. Hidden columns are included as well. If two columns share a
                    // hash code, Add throws; the exception is logged and the remaining columns get
                    // no entry.
                    _lstColumnScale.Add(column.GetHashCode(), column.Width * 1.0 / tblConversionDetails.Width);
                }
            }
            catch (System.Threading.ThreadAbortException) { throw; }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{F958121E-3E34-48cc-8E71-B24A54D3906B}");
            }
        }

        private void InitializeConversionController()
        {
            ProcessorContext ctx = this.GetService<ProcessorContext>();

            try
            {
                // Disposes any earlier controller first, so two controllers are never held at
                // once.
                DisposeConversionController();

                _hdlCtrlProcess = new ProcessController(this);
                // For tasks other than Home and Tablet, DataLocation is left at whatever the
                // controller starts with.
                _hdlCtrlProcess.RecordInfo = RecordInfo;

                if (ctx.Task == LinkType.ElvaRiaHome)
                {
                    if (RecordInfo.MobileInfo != null)
                    {
                        _hdlCtrlProcess.DataLocation = RecordInfo.MobileInfo.DataDestination;
                    }
                    else
                    {
                        // With no mobile info on the record, Home falls back to 240p output;
                        // Tablet falls back to 1080p in the same way.
                        _hdlCtrlProcess.DataLocation = DataLocations.MP4_240;
                    }
                }
                else if (ctx.Task == LinkType.ElvaRiaTablet)
                {
                    if (RecordInfo.TabletInfo != null)
                    {
                        _hdlCtrlProcess.DataLocation = RecordInfo.TabletInfo.DataDestination;
                    }
                    else
                    {
                        _hdlCtrlProcess.DataLocation = DataLocations.MP4_1080;
                    }
                }
            }
            catch (System.Threading.ThreadAbortException ex) { throw ex; }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{E247248F-FD5A-4826-BA06-187804AB0F29}");
            }
        }

        private void DisposeConversionController()
        {
            try
            {
                if (_hdlCtrlProcess != null)
                {
                    _hdlCtrlProcess.Dispose();
                }
            }
            catch (System.Threading.ThreadAbortException) { throw; }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{CBBDD9C4-F267-4b76-9A41-5DF6AA82D032}");
            }
            finally
            {
                // Set to null even when Dispose throws, so the click and check box handlers treat
                // the controller as gone.
                _hdlCtrlProcess = null;
            }
        }

        #endregion

        #region General Events

        private void CtrlGenerateLinks_Load(object sender, EventArgs e)
        {
            try
            {
                // Passes null so the record panel starts without a status.
                pnlRecordDetails.UpdateRecordDetails(RecordInfo);
                pnlRecordDetails.UpdateStatus(null);

                // Runs first because it fixes _actionText, which the Status handler later puts
                // back on the button.
                InitializeUiText();
                InitializeConversionDetailsTable();
                InitializeTableColumnScale();
                InitializeConversionController();

                ProcessorContext ctx = this.GetService<ProcessorContext>();
                // The count lives in the shared context and is decremented before the click, so
                // each unit of the count starts exactly one panel's run.
                if (ctx.AutoStartCount > 0) 
                {
                    ctx.AutoStartCount--;
                    btnProceed.PerformClick();
                }
            }
            catch (System.Threading.ThreadAbortException) { throw; }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{A8D10C5D-F34F-481f-ABC6-695F268928D8}");
            }
        }

        private void CtrlGenerateLinks_Disposed(object sender, EventArgs e)
        {
            DisposeConversionController();
        }

        #endregion

        #region Table Events

        private void tblConversionDetails_SizeChanged(object sender, EventArgs e)
        {
            try
            {
                // Resize events that arrive before Load has recorded the ratios are ignored.
                if (_lstColumnScale == null) { return; }
                if (!(sender is Table)) { return; }

                Table objTable = (Table)sender;
                foreach (Column column in objTable.ColumnModel.Columns)
                {
                    try
                    {
                        // Each column is handled inside its own try, so a missing key (an indexer
                        // lookup throws) only skips that column. Columns with a zero ratio keep
                        // their width. Example: Title's ≈0.292 ratio in an 800 wide table gives
                        // round(233.7) = 234.
                        if (_lstColumnScale[column.GetHashCode()] > 0)
                        {
                            column.Width = (int)Math.Round(objTable.Width * _lstColumnScale[column.GetHashCode()], 0);
                        }
                    }
                    catch (System.Threading.ThreadAbortException) { throw; }
                    catch (Exception ex)
                    {
                        LoggerManager<CvLogger>.RecordMessage(ex, null, "{E1351162-934A-456d-9B43-B7F167F8AB1F}");
                    }
                }
            }
            catch (System.Threading.ThreadAbortException) { throw; }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{E289CC5A-56F3-4120-9E06-FF3B0D2AAA2E}");
            }
        }

        private void tblConversionDetails_CellDoubleClick(object sender, CellMouseEventArgs e)
        {
            try
            {
                // Index 5 is the indicator image column, the sixth column in the designer's order.
                if (e.Cell.Index == 5)
                {
                    ChapterDetailRow row = e.Cell.Row as ChapterDetailRow;
                    if (row == null || row.ChapterDetails == null) { return; }

                    if (!string.IsNullOrEmpty(row.ChapterDetails.LogFilePath))
                    {
                        // Hands the chapter's log file path to Process.Start; nothing happens when
                        // the path is null or empty.
                        Process.Start(row.ChapterDetails.LogFilePath);
                    }
                }
            }
            catch (System.Threading.ThreadAbortException) { throw; }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{6ABE1B50-0FD4-4CF9-8624-13766CAB313D}");
            }

        }

        #endregion

        #region Check Box Events

        private void chkOverwriteConvertedFiles_CheckedChanged(object sender, EventArgs e)
        {
            // A change made before the controller exists, or after it is disposed, is not stored
            // anywhere.
            if (this._hdlCtrlProcess != null)
            {
                this._hdlCtrlProcess.OverwriteConvertedFiles = this.chkOverwriteConvertedFiles.Checked;
            }
        }

        #endregion

        #region Button Events

        private void btnProceed_Click(object sender, EventArgs e)
        {
            try
            {
                if (_hdlCtrlProcess == null) { return; }
                // The button stays disabled until a Status change reaches
                // RecordInfo_PropertyChanged, which is the only place in this class that enables
                // it again.
                CvUiUtil.UpdateControlEnableStatus(btnProceed, false);

                // The same button both stops a running controller and starts a stopped one with
                // the record's ID.
                if (_hdlCtrlProcess.Running)
                {
                    _hdlCtrlProcess.EndProcess();
                }
                else
                {
                    _hdlCtrlProcess.BeginProcess(RecordInfo.ID);
                }
            }
            catch (System.Threading.ThreadAbortException) { throw; }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{57703626-559D-4d48-BE92-EBF9A5D37A71}");
            }
        }

        #endregion

        #region Data Model Events
        private void RegisterDataModel()
        {
            try
            {
                if (RecordInfo == null) { return; }
                // Paired with UnregisterDataModel in the RecordInfo setter; removing a handler
                // that was never added is a no-op for a standard event.
                RecordInfo.PropertyChanged += RecordInfo_PropertyChanged;
            }
            catch (System.Threading.ThreadAbortException) { }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }
        }

        private void UnregisterDataModel()
        {
            try
            {
                if (RecordInfo == null) { return; }
                RecordInfo.PropertyChanged -= RecordInfo_PropertyChanged;
            }
            catch (System.Threading.ThreadAbortException) { }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }
        }

        private void RecordInfo_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            try
            {
                if (RecordInfo == null) { return; }
                // Title and Series changes never affect the button. Any other property name apart
                // from Status also falls through without doing anything.
                if (e != null && e.PropertyName == "Title") { return; }
                if (e != null && e.PropertyName == "Series") { return; }

                // A null argument is treated as a general refresh and handled like a Status
                // change.
                if (e == null || e.PropertyName == "Status")
                {
                    // Status is tested as flags for Archived and ProductionCompleted, but Draft
                    // only matches when it is the whole value. Example: Draft combined with
                    // another flag besides those two takes the running branch.
                    if (RecordInfo.Status == RecordDetails.RecordStatuses.Draft ||
                        (RecordInfo.Status & RecordDetails.RecordStatuses.Archived) > 0 ||
                        (RecordInfo.Status & RecordDetails.RecordStatuses.ProductionCompleted) > 0)
                    {
                        CvUiUtil.UpdateControlText(btnProceed, _actionText);
                        CvUiUtil.UpdateControlEnableStatus(btnProceed, true);
                        UpdateDescriptionForStoppedState();
                    }
                    else
                    {
                        CvUiUtil.UpdateControlText(btnProceed, CtrlGenerateLinks.ProceedStop);
                        CvUiUtil.UpdateControlEnableStatus(btnProceed, true);
                        UpdateDescriptionForRunningState();
                    }
                }
            }
            catch (System.Threading.ThreadAbortException) { }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }
        }

        #endregion

        #region Helper Functions
        private void UpdateDescriptionForRunningState()
        {
            ProcessorContext ctx = this.GetService<ProcessorContext>();
            string actionDesc = null;

            try
            {
                // Leaves the label unchanged when the task matches none of these branches, because
                // actionDesc stays null.
                if (ctx.Task == LinkType.ElvaRiaHome || ctx.Task == LinkType.ElvaRiaTablet)
                {
                    actionDesc = string.Format(
                        "Creating ElvaRia Online {0}...", GetDefinitionText());
                }
                else if (ctx.Task == LinkType.ElvaRiaOnline)
                {
                    actionDesc = "Synchronising video with ElvaRia Online...";
                }
                else if (ctx.Task == LinkType.ElvaRiaWireless)
                {
                    actionDesc = "Creating ElvaRia Wireless cache...";
                }
                else if (ctx.Task == LinkType.EncodingService)
                {
                    actionDesc = "Encoding video into WMV format...";
                }

                if (!string.IsNullOrWhiteSpace(actionDesc))
                {
                    CvUiUtil.UpdateControlText(lblDescription, actionDesc);
                }
            }
            catch { }
        }

        private void UpdateDescriptionForStoppedState()
        {
            ProcessorContext ctx = this.GetService<ProcessorContext>();
            string actionDesc = null;

            try
            {
                // Mirrors UpdateDescriptionForRunningState, with wording for a stopped run.
                if (ctx.Task == LinkType.ElvaRiaHome || ctx.Task == LinkType.ElvaRiaTablet)
                {
                    actionDesc = string.Format(
                        "ElvaRia Online {0} creation process has stopped.", 
                        GetDefinitionText());
                }
                else if (ctx.Task == LinkType.ElvaRiaOnline)
                {
                    actionDesc = "ElvaRia Online video synchronisation process has stopped.";
                }
                else if (ctx.Task == LinkType.ElvaRiaWireless)
                {
                    actionDesc = "ElvaRia Wireless cache creation process has stopped.";
                }
                else if (ctx.Task == LinkType.EncodingService)
                {
                    actionDesc = "Video encoding process has stopped.";
                }

                if (!string.IsNullOrWhiteSpace(actionDesc))
                {
                    CvUiUtil.UpdateControlText(lblDescription, actionDesc);
                }
            }
            catch { }
        }

        private string GetDefinitionText()
        {
            ProcessorContext ctx = this.GetService<ProcessorContext>();
            string location = null;
            DataLocations? dataLoc = null;

            // Unlike InitializeConversionController, there is no 240p or 1080p fallback here. A
            // missing mobile or tablet info, or any other task, leads to a null return.
            if (ctx.Task == LinkType.ElvaRiaHome)
            {
                if (RecordInfo.MobileInfo != null)
                {
                    dataLoc = RecordInfo.MobileInfo.DataDestination;
                }
            }
            else if (ctx.Task == LinkType.ElvaRiaTablet)
            {
                if (RecordInfo.TabletInfo != null)
                {
                    dataLoc = RecordInfo.TabletInfo.DataDestination;
                }
            }

            if (dataLoc.HasValue)
            {
                location = GetDefinitionText(dataLoc.Value);
            }

            if (!string.IsNullOrWhiteSpace(location))
            {
                // Example: a tablet destination of MP4_720 gives "720p version".
                return string.Format("{0} version", location);
            }
            else
            {
                return null;
            }
        }

        private string GetDefinitionText(DataLocations location)
        {
            string definition = null;

            // Only the five MP4 locations have text; any other value returns null, which the
            // caller treats as no definition.
            switch (location)
            {
                case DataLocations.MP4_240:
                    definition = "240p";
                    break;
                case DataLocations.MP4_360:
                    definition = "360p";
                    break;
                case DataLocations.MP4_480:
                    definition = "480p";
                    break;
                case DataLocations.MP4_720:
                    definition = "720p";
                    break;
                case DataLocations.MP4_1080:
                    definition = "1080p";
                    break;
            }

            return definition;
        }
        #endregion
    }
}
