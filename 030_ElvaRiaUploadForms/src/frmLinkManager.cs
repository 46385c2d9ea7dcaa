/*
 * Hosts the link-manager window. On load it takes a link type and record id, then on a worker
 * thread loads the record's details and docks one option panel, chosen from the link-type flags
 * and the record's encoding state. The form is also its own service hub: it registers itself as
 * progress, message and transit-status displayer, along with a shared ProcessorContext that the
 * link-type property, the banner image and the panel choice all read. A record status that carries
 * both Completed and Stopped sets off a reload, which removes the panel, restores the original
 * size and picks a panel again. Only one worker thread is tracked, and starting a new one aborts
 * the one before it.
 */
using System;
using System.Net;
using System.Threading;

using System.ComponentModel;
using System.ComponentModel.Design;
using System.Drawing;
using System.Windows.Forms;

using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;

using ElvaRia.Upload.Components;
using ElvaRia.Upload.Components.Data;
using ElvaRia.Upload.Forms.Controller;
using ElvaRia.Upload.Forms.Interface;
using ElvaRia.Upload.Forms.Models;
using ElvaRia.Upload.Forms.UI;
using ElvaRia.Upload.Forms.UI.Option_Panels;

namespace ElvaRia.Upload.Forms
{
    public class frmLinkManager : Form,
        IServiceProvider,
        ITransitStatusDisplayer
    {
        #region Constant Variables
        //StdOptionOffset
        private const int OPTION_PANEL_OFFSET_WIDTH = 4;
        /// <summary>
        /// Extra width and height added on top of the panel size and margins when the form is
        /// resized to fit an option panel in AddOptionPanel.
        /// </summary>
        private const int OPTION_PANEL_OFFSET_HEIGHT = 4;

        #endregion

        #region Member Variables

        /// <summary>
        /// Service container for this form; every GetService lookup, including the shared
        /// ProcessorContext, resolves through it, so it must be filled before MainLinkType or
        /// UpdateStatusImage are used.
        /// </summary>
        private ServiceContainer services;

        /// <summary>
        /// Record id to load. It defaults to 0, and the value from CvCommandAnalyzer replaces it on
        /// load only when that value is positive.
        /// </summary>
        private int intRecordId;

        /// <summary>
        /// Created in InitializeComponent with the components container, so it exists from
        /// construction onward. InitializeRecordInfo fills this same object in place rather than
        /// replacing it.
        /// </summary>
        private RecordDetails recordInfo;

        /// <summary>
        /// Value stored by the ITransitStatusDisplayer.Status setter. Only the getter reads it
        /// back; the banner image does not depend on it.
        /// </summary>
        private TransitStatus intTransitStatus = TransitStatus.Normal;

        ModelInitializer modelInitializer;
        /// <summary>
        /// Set to (12, 12) in the constructor. Option panels are placed at this point, and twice
        /// each coordinate is added as margin when the form is sized to a panel.
        /// </summary>
        Point stcStdOptionLocation;
        /// <summary>
        /// Form size captured after initialization and before the first panel resizes the form;
        /// StartStatusUpdateProcess restores it unless it is still Size.Empty.
        /// </summary>
        Size stcOriginalSize = Size.Empty;
        /// <summary>
        /// The option panel currently docked, if any. It is removed on refresh and disposed when
        /// the form closes.
        /// </summary>
        private Control currentPanel = null;
        /// <summary>
        /// The single tracked worker thread; StartProc aborts the running one before replacing it.
        /// </summary>
        Thread hdlThrdProc = null;

        #endregion

        #region Behaviour Properties

        /// <summary>
        /// Reports progress through the shared prgStatus bar. With the default 0–100 range, 50 sets
        /// the value and block style, -1 leaves the value alone and switches to marquee, and 150
        /// leaves the value alone but keeps block style.
        /// </summary>
        double IProgressDisplayer.Progress
        {
            get { return prgStatus.Value; }
            set
            {
                if (value >= prgStatus.Minimum && value <= prgStatus.Maximum)
                    CvUiUtil.UpdateControlValue(prgStatus, (int)value);

                if (value < 0)
                    CvUiUtil.UpdateProgressBarStyle(prgStatus, ProgressBarStyle.Marquee);
                else
                    CvUiUtil.UpdateProgressBarStyle(prgStatus, ProgressBarStyle.Blocks);
            }
        }

        string IDisplayer.Message
        {
            get { return lblStatus.Text; }
            set { CvUiUtil.UpdateControlText(lblStatus, value); }
        }

        TransitStatus ITransitStatusDisplayer.Status
        {
            get { return intTransitStatus; }
            set
            {
                // Any status write redraws the banner, yet UpdateStatusImage picks the image from
                // the context's link type rather than from the status value.
                intTransitStatus = value;
                UpdateStatusImage();
            }
        }

        /// <summary>
        /// Picks the banner by testing link-type flags in order: Wireless, Online, Encoding,
        /// StructSync. The first match wins, so a type holding both Wireless and Online shows the
        /// wireless logo; with no match, the image is left unchanged.
        /// </summary>
        private void UpdateStatusImage()
        {
            ProcessorContext context = this.GetService<ProcessorContext>();

            if ((context.MainLinkType & LinkType.ElvaRiaWireless
                    ) == LinkType.ElvaRiaWireless)
            {
                CvUiUtil.UpdateControlImage(picStatus, ElvaRia.Upload.Forms.UI.Images.BannerImages.elvaria_wireless_logo_03);
            }
            else if ((context.MainLinkType & LinkType.ElvaRiaOnline
                            ) == LinkType.ElvaRiaOnline)
            {
                CvUiUtil.UpdateControlImage(picStatus, ElvaRia.Upload.Forms.UI.Images.BannerImages.elvaria_online_logo);
            }
            else if ((context.MainLinkType & LinkType.EncodingService
                         ) == LinkType.EncodingService)
            {
                CvUiUtil.UpdateControlImage(picStatus, ElvaRia.Upload.Forms.UI.Images.BannerImages.elvaria_encoding_baner);
            }
            else if ((context.MainLinkType & LinkType.StructSync
                            ) == LinkType.StructSync)
            {
                CvUiUtil.UpdateControlImage(picStatus, ElvaRia.Upload.Forms.UI.Images.BannerImages.elvaria_online_logo);
            }
        }

        #endregion

        #region Display Properties
        /// <summary>
        /// Resolves services from the container; it returns null only if the container was never
        /// created.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
                return services.GetService(serviceType);

            return null;


        }

        #endregion

        #region Input Parameters

        public int RecordId
        {
            get { return intRecordId; }
            set { intRecordId = value; }
        }

        /// <summary>
        /// Reads and writes the link type stored in the shared ProcessorContext, so it only works
        /// after the constructor has registered that context.
        /// </summary>
        public LinkType MainLinkType
        {
            get { return  this.GetService<ProcessorContext>().MainLinkType ; }
            set {  this.GetService<ProcessorContext>().MainLinkType = value ; }
        }

        /// <summary>
        /// When set, opening an Online link for a record already encoded in Home first marks that
        /// record's chapter file as binary-deleted in the local database.
        /// </summary>
        public bool EnableBinaryDataRemoval
        {
            get;
            set;
        }

        #endregion

        #region Constructors

        /// <summary>
        /// Parameterless constructor; it passes null, which makes the form build a root service
        /// container.
        /// </summary>
        public frmLinkManager() : this(null)
        {

        }

        public frmLinkManager(IServiceProvider parentService)
        {
            InitializeComponent();

            intRecordId = 0;

            stcStdOptionLocation = new Point(12, 12);

            // A null parent yields a root container from ServiceInitializer; otherwise a new
            // container chains lookups it cannot answer to the parent.
            if (parentService == null)
                services = ServiceInitializer.GetRootService(parentService);
            else
                services = new ServiceContainer(parentService);

            // The form registers itself under three displayer interfaces, so code that resolves
            // any of them through this container reports back into this window's status panel.
            services.AddService(typeof(ITransitStatusDisplayer), this);

            services.AddService(typeof(IProgressDisplayer), this);
            services.AddService(typeof(IDisplayer), this);

            // Each form gets its own ProcessorContext, so link type, task and record id are not
            // shared with the parent provider's context.
            ProcessorContext context = new ProcessorContext();
            services.AddService(typeof(ProcessorContext), context);

            this.modelInitializer = new ModelInitializer(this);
        }

        #endregion

        #region Form Events
        /// <summary>
        /// Load handler. Analyzer values override the current settings only when they are set,
        /// meaning a link type above Undefined or a record id above 0. The record id is then copied
        /// into the context, and initialization moves to a worker thread. Failures are only logged.
        /// </summary>
        private void frmLinkManager_Load(object sender, EventArgs e)
        {
            try
            {
                ProcessorContext context = this.GetService<ProcessorContext>();

                CvCommandAnalyzer analyzer = new CvCommandAnalyzer();

                if (analyzer.MainLinkType > LinkType.Undefined)
                    context.MainLinkType = analyzer.MainLinkType;

                if (analyzer.RecordId > 0)
                    RecordId = analyzer.RecordId;

                context.RecordId = RecordId;

                // Resets the context's auto-start count before the worker begins.
                context.InitializeAutoStartCount();

                StartProc(new ThreadStart(StartInitialzingProcess));
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{A85A5B04-9146-4582-94C6-B4370AF37E6C}");
            }
        }

        /// <summary>
        /// Disposes the docked option panel on close; errors are logged and do not block closing.
        /// </summary>
        private void frmLinkManager_FormClosing(object sender, FormClosingEventArgs e)
        {
            try
            {
                if (currentPanel != null)
                    currentPanel.Dispose();
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{B4EFC512-DAAA-4258-AA9D-A5997D5DC0AB}");
            }
        }

        #endregion

        #region Data Model Event Handlers
        /// <summary>
        /// Subscribes to the record's PropertyChanged. It is paired with UnregisterDataModel around
        /// every reload, so the handler is attached once at most.
        /// </summary>
        private void RegisterDataModel()
        {
            if (recordInfo == null)
                return;

            recordInfo.PropertyChanged += new PropertyChangedEventHandler(recordInfo_PropertyChanged);
        }

        private void UnregisterDataModel()
        {
            if (recordInfo == null)
                return;

            // Removing a new delegate built on the same target and method detaches the one added
            // in RegisterDataModel.
            recordInfo.PropertyChanged -= new PropertyChangedEventHandler(recordInfo_PropertyChanged);
        }

        /// <summary>
        /// Reacts to record status changes, including a null args object, by starting a full
        /// refresh on a new worker thread.
        /// </summary>
        private void recordInfo_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            try
            {
                if (recordInfo == null)
                    return;

                if (e == null || e.PropertyName == "Status")
                {
                    // Both flags must be present. Completed alone gives Completed, which does not
                    // equal Completed|Stopped, so nothing happens; Completed|Stopped passes and
                    // starts StartStatusUpdateProcess.
                    if ((recordInfo.Status & (ProcessStatus.Completed | ProcessStatus.Stopped)) == (ProcessStatus.Completed | ProcessStatus.Stopped))
                        StartProc(new ThreadStart(StartStatusUpdateProcess));
                }
            }
            catch (ThreadAbortException) { }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }
        }

        #endregion

        #region Option Panels Management
        /// <summary>
        /// Creates an option panel of the given type, hands it the record if it is an
        /// IRecordController, resizes the form to fit it, and docks it at the standard location. It
        /// returns null if creation fails; the error is logged.
        /// </summary>
        private Control AddOptionPanel(Type controlType)
        {
            Control panel;

            try
            {
                Type serviceProviderType = typeof(IServiceProvider);

                // Control types that implement IServiceProvider are built with the form as a
                // constructor argument; other types use the parameterless path.
                if (serviceProviderType.IsAssignableFrom(controlType))
                    panel = CvUiUtil.CreateControl(this, controlType, new object[] { this });
                else
                    panel = CvUiUtil.CreateControl(this, controlType);

                if (panel == null)
                    return null;

                if (panel is IRecordController)
                    ((IRecordController)panel).RecordInfo = recordInfo;


                // For a 400x200 panel the form becomes (400 + 4 + 24) x (200 + 4 + 24) = 428x228.
                CvUiUtil.UpdateControlSize(this, new Size(panel.Width + OPTION_PANEL_OFFSET_WIDTH + stcStdOptionLocation.X * 2,
                                                                panel.Height + OPTION_PANEL_OFFSET_HEIGHT + stcStdOptionLocation.Y * 2));

                // Anchoring to all four sides makes the panel stretch with the form after it is
                // docked.
                CvUiUtil.UpdateControlAnchor(panel, AnchorStyles.Left | AnchorStyles.Right | AnchorStyles.Top | AnchorStyles.Bottom);

                CvUiUtil.UpdateControlLocation(panel, stcStdOptionLocation);

                CvUiUtil.AddControl(this, panel);

                return panel;
            }
            catch (ThreadAbortException) { throw; }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{D51956B5-3C42-4c68-A3B1-C46DF0E744FF}");
            }

			return null;
        }

        /// <summary>
        /// Chooses and docks the panel for the current link type and sets context.Task to match.
        /// Branches are tested in order, so Home and Tablet take precedence whenever their encoding
        /// conditions hold, even if Wireless or Online flags are also set.
        /// </summary>
        private void ShowLinkStatus()
        {
            ProcessorContext context = this.GetService<ProcessorContext>();

            try
            {
                //Home
                if ((context.MainLinkType & LinkType.ElvaRiaHome) == LinkType.ElvaRiaHome
                        && recordInfo.EncodedInHome
                        && recordInfo.MobileInfo != null
                        && recordInfo.MobileInfo.Encoded == false)
                {
                    // Home is chosen only when the record is encoded in Home and its mobile info
                    // exists but is not yet encoded.
                    context.Task = LinkType.ElvaRiaHome;

                    currentPanel = AddOptionPanel(typeof(CtrlGenerateLinks));
                }
                //Tablet
                else if ((context.MainLinkType & LinkType.ElvaRiaTablet) == LinkType.ElvaRiaTablet
                         && recordInfo.EncodedInHome
                         && recordInfo.TabletInfo != null
                         && recordInfo.TabletInfo.Eligible
                         && recordInfo.TabletInfo.Encoded == false)
                {
                    // Tablet also requires the tablet info to exist, be eligible and not yet be
                    // encoded.
                    context.Task = LinkType.ElvaRiaTablet;

                    currentPanel = AddOptionPanel(typeof(CtrlGenerateLinks));
                }
                else if ((context.MainLinkType & LinkType.ElvaRiaWireless) == LinkType.ElvaRiaWireless)
                {
                    context.Task = LinkType.ElvaRiaWireless;

                    // Records already encoded for Wireless show their link details; otherwise new
                    // links can be generated only if the wireless account check passes.
                    if (recordInfo.EncodedInWireless)
                        currentPanel = AddOptionPanel(typeof(CtrlLinkDetails));
                    else
                    {
                        if (IsValidWirelessAccountStatus() == true)
                            currentPanel = AddOptionPanel(typeof(CtrlGenerateLinks));
                        else
                            CvUiUtil.PerformAction(this, "Close");
                    }
                }
                else if ((context.MainLinkType & LinkType.ElvaRiaOnline) == LinkType.ElvaRiaOnline)
                {
                    context.Task = LinkType.ElvaRiaOnline;

                    // Online shows details for records already encoded in Home; otherwise it needs
                    // a Library account before links can be generated.
                    if (recordInfo.EncodedInHome)
                    {
                        if (this.EnableBinaryDataRemoval)
                        {
                            using (CvdbWriter writer = new CvdbWriter(CvState.DatabaseFilePath))
                            {
                                // The writer accepts concurrency issues and is given the binary
                                // data folder before it updates the chapter file status to
                                // BinaryDeleted.
                                writer.AcceptConcurrencyIssue = true;
                                writer.BinaryDataPath = CvState.BinaryDataDirPath;
                                writer.UpdateChapterFileStatus(recordInfo.ID, (int)ElvaRia.Library.Components.LibraryFileStatus.BinaryDeleted);
                            }
                        }

                        currentPanel = AddOptionPanel(typeof(CtrlLinkDetails));
                    }
                    else
                    {
                        if (IsValidHomeAccountStatus() == true)
                            currentPanel = AddOptionPanel(typeof(CtrlGenerateLinks));
                        else
                            CvUiUtil.PerformAction(this, "Close");
                    }
                }
                else if ((context.MainLinkType & LinkType.EncodingService) == LinkType.EncodingService)
                {
                    // Encoding shows encoding details once the record is encoded in WMV, and link
                    // generation otherwise.
                    context.Task = (LinkType.EncodingService);

                    if (recordInfo.EncodedInWmv)
                        currentPanel = AddOptionPanel(typeof(CtrlEncodingDetails));
                    else
                        currentPanel = AddOptionPanel(typeof(CtrlGenerateLinks));
                }
                else if ((context.MainLinkType & LinkType.StructSync) == LinkType.StructSync)
                {
                    // StructSync always shows the structure-sync panel, whatever the record state.
                    context.Task = LinkType.StructSync;

                    currentPanel = AddOptionPanel(typeof(CtrlStructureSync));
                }
            }
            catch (ThreadAbortException ex)
            {
                // Abort requests from StopProc are passed on instead of being logged like other
                // errors.
                throw ex;
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{D1779164-F560-4119-9A62-CF36C426460B}");
            }
        }

        /// <summary>
        /// Returns false, after a warning box, only when a home user exists, has no cache server
        /// address, and the link type includes Wireless. With no home user it returns true.
        /// </summary>
        private bool IsValidWirelessAccountStatus()
        {
            ProcessorContext context = this.GetService<ProcessorContext>();

            if ((CvState.HomeUser != null && string.IsNullOrEmpty(CvState.HomeUser.CacheServerAddress) == true && (context.MainLinkType & LinkType.ElvaRiaWireless) == LinkType.ElvaRiaWireless))
            {
                string strMessage = null;

                // The wording differs depending on whether this is running on the library server.
                if (CvState.IsLibraryServer == true)
                    strMessage = "You will need to setup ElvaRia Wireless from the Tools menu before using this feature.\r\n\r\nYou may need to restart ElvaRia Library Server after the setup.";
                else
                    strMessage = "You will need to setup ElvaRia Wireless from the Tools menu in ElvaRia Library Server before using this feature.\r\n\r\nYou may need to restart ElvaRia Library Manager after the setup.";

                CvUiUtil.ShowMessageBox
                    (MessageBoxButtons.OK, MessageBoxDefaultButton.Button1, "ElvaRia Wireless"
                    , MessageBoxIcon.Exclamation, this, strMessage);

                return false;
            }

            return true;
        }

        /// <summary>
        /// Returns false, after a warning box, when the home user from services lacks the Library
        /// account flag and the link type includes Online.
        /// </summary>
        private bool IsValidHomeAccountStatus()
        {
            ProcessorContext context = this.GetService<ProcessorContext>();

            CvHomeUser homeUser = this.GetService<CvHomeUser>();

            if ((homeUser.CurrentUserType & ElvaRia.Upload.Components.AccountType.Library) != (ElvaRia.Upload.Components.AccountType.Library)
                    && (context.MainLinkType & LinkType.ElvaRiaOnline) == LinkType.ElvaRiaOnline)
            {
                string strMessage = null;

                if (CvState.IsLibraryServer == true)
                    strMessage = "You will need to setup ElvaRia Online from the Tools menu before using this feature.";
                else
                    strMessage = "You will need to setup ElvaRia Online from the Tools menu in ElvaRia Publisher Server before using this feature.";

                CvUiUtil.ShowMessageBox
                            (MessageBoxButtons.OK, MessageBoxDefaultButton.Button1, "ElvaRia Online"
                            , MessageBoxIcon.Exclamation, this, strMessage);

                return false;
            }

            return true;
        }

        #endregion

        #region Procedure
        /// <summary>
        /// Runs on the worker thread started from Load and makes its UI changes through CvUiUtil.
        /// It sets the window title, reloads the record with the handler detached, shows the
        /// matching panel, and closes the form on any failure other than an abort.
        /// </summary>
        private void StartInitialzingProcess()
        {
            ProcessorContext context = this.GetService<ProcessorContext>();

            try
            {
                CvUiUtil.UpdateControlVisibleStatus(pnlStatus, true);

                string title = null;

                // The title order (Online before Wireless) differs from the banner order, so a
                // type with both flags gets the Online title but the wireless banner. StructSync
                // reuses the Online title, and no matching flag leaves the title null.
                if ((context.MainLinkType & LinkType.ElvaRiaOnline) == LinkType.ElvaRiaOnline)
                    title = "ElvaRia Online";
                else if ((context.MainLinkType & LinkType.ElvaRiaWireless) == LinkType.ElvaRiaWireless)
                    title = "ElvaRia Wireless";
                else if ((context.MainLinkType & LinkType.EncodingService) == LinkType.EncodingService)
                    title = "ElvaRia Encoding";
                else if ((context.MainLinkType & LinkType.StructSync) == LinkType.StructSync)
                    title = "ElvaRia Online";

                 CvUiUtil.UpdateControlText(this, title);

                UnregisterDataModel();

                // The handler is detached while the record is refilled, so changes made during
                // loading cannot start a nested refresh.
                modelInitializer.InitializeRecordInfo(RecordId, recordInfo);

                RegisterDataModel();

                // A non-blank record title is appended, for example "ElvaRia Online - Lecture 1".
                if (!string.IsNullOrWhiteSpace(recordInfo?.Title))
                {
                    CvUiUtil.UpdateControlText(this, string.Format("{0} - {1}", title, recordInfo.Title));
                }

                CvUiUtil.UpdateControlVisibleStatus(pnlStatus, false);

                // Captured before ShowLinkStatus resizes the form for a panel, so a refresh can
                // return to this size.
                stcOriginalSize = this.Size;

                ShowLinkStatus();
            }
            catch (ThreadAbortException) { throw; }
            catch (WebException webEx)
            {
                LoggerManager<CvLogger>.RecordMessage(webEx, null, "{ACA1706E-E514-475D-8082-FBCB2893A671}");

                CvUiUtil.ShowMessageBox(MessageBoxButtons.OK, MessageBoxDefaultButton.Button1, this.Text, MessageBoxIcon.Error, this
                                                                                    , string.Format("Unable to update video sync status. Network was not available.{0}{0}Details: {1}"
                                                                                                                        , Environment.NewLine, webEx.Message));

                CvUiUtil.PerformAction(this, "Close");
            }
            catch (Exception ex)
            {
                string exMessage = ex.Message;
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{01D08E8C-3442-48df-B3BD-63990C2FEA96}");

                // Only an exception of exactly type InvalidOperationException, not a subclass,
                // swaps in the configuration hint.
                if (ex.GetType() == typeof(InvalidOperationException))
                {
                    exMessage = $"There might be an invalid Home API service URL specified in the application's configuration settings. " +
                        $"You may go to application's installation directory to locate it and verify.";
                }

                CvUiUtil.ShowMessageBox(MessageBoxButtons.OK, MessageBoxDefaultButton.Button1, this.Text, MessageBoxIcon.Error, this,
                    string.Format("Unable to initialise video sync info.\r\n{0}", exMessage));

				CvUiUtil.PerformAction(this, "Close");
            }
        }

        /// <summary>
        /// Refresh path started by a record status change. It removes the current panel, restores
        /// the pre-panel size, reloads the record with the handler detached, and picks a panel
        /// again. Unlike initialization, its errors show a message but leave the form open.
        /// </summary>
        private void StartStatusUpdateProcess()
        {
            try
            {
                UnregisterDataModel();

                CvUiUtil.RemoveControl(this, currentPanel);

                // Size.Empty means initialization never reached the capture point, so the current
                // size is kept.
                if (stcOriginalSize != Size.Empty)
                    CvUiUtil.UpdateControlSize(this, stcOriginalSize);

                CvUiUtil.UpdateControlVisibleStatus(pnlStatus, true);

                modelInitializer.InitializeRecordInfo(RecordId, recordInfo);

                RegisterDataModel();

                CvUiUtil.UpdateControlVisibleStatus(pnlStatus, false);

                ShowLinkStatus();
            }
            catch (ThreadAbortException ex)
            {
                throw ex;
            }
            catch (WebException webEx)
            {
                LoggerManager<CvLogger>.RecordMessage(webEx, null, "{62AAE531-72B8-4687-9034-BE2926FC0ADA}");

                CvUiUtil.ShowMessageBox(MessageBoxButtons.OK, MessageBoxDefaultButton.Button1, this.Text, MessageBoxIcon.Error, this
                    , string.Format("Unable to update video sync status. Network was not available.{0}{0}Details: {1}"
                                        , Environment.NewLine, webEx.Message));
            }
            catch (Exception ex)
            {
                LoggerManager<CvLogger>.RecordMessage(ex, null, "{D4FD9844-4D26-4d66-8A2B-5C1AB9E21514}");

                CvUiUtil.ShowMessageBox(MessageBoxButtons.OK, MessageBoxDefaultButton.Button1, this.Text, MessageBoxIcon.Error, this,
                    string.Format("Unable to update video sync status. {0}", ex.Message));
            }
        }

        /// <summary>
        /// Aborts any running worker before starting the new one, so at most one tracked procedure
        /// runs at a time.
        /// </summary>
        private void StartProc(ThreadStart hdlStartInfo)
        {
            StopProc();

            hdlThrdProc = new Thread(hdlStartInfo);
            hdlThrdProc.Start();
        }

        private void StopProc()
        {
            if (hdlThrdProc == null)
                return;

            // Aborts only a thread with none of the Unstarted, Stopped or Aborted bits, for
            // example one that is running or in WaitSleepJoin; threads that are finished or not
            // yet started are left alone.
            if ((hdlThrdProc.ThreadState & (ThreadState.Unstarted | ThreadState.Stopped | ThreadState.Aborted)) == 0)
                hdlThrdProc.Abort();
        }
        #endregion

        #region Override
        /// <summary>
        /// Also stops the worker thread, so a running initialization or refresh is aborted when the
        /// form is disposed.
        /// </summary>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }

            StopProc();

            base.Dispose(disposing);
        }

        #endregion

        #region Designer generated code

        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Panel pnlStatus;
        private System.Windows.Forms.ProgressBar prgStatus;
        private System.Windows.Forms.Label lblStatus;
        private System.Windows.Forms.PictureBox picStatus;

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(frmLinkManager));
            this.pnlStatus = new System.Windows.Forms.Panel();
            this.picStatus = new System.Windows.Forms.PictureBox();
            this.prgStatus = new System.Windows.Forms.ProgressBar();
            this.lblStatus = new System.Windows.Forms.Label();
            this.recordInfo = new ElvaRia.Upload.Forms.Models.RecordDetails(this.components);
            this.pnlStatus.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.picStatus)).BeginInit();
            this.SuspendLayout();
            // 
            // pnlStatus
            // 
            this.pnlStatus.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.pnlStatus.Controls.Add(this.picStatus);
            this.pnlStatus.Controls.Add(this.prgStatus);
            this.pnlStatus.Controls.Add(this.lblStatus);
            this.pnlStatus.Location = new System.Drawing.Point(12, 3);
            this.pnlStatus.Name = "pnlStatus";
            this.pnlStatus.Size = new System.Drawing.Size(412, 227);
            this.pnlStatus.TabIndex = 0;
            // 
            // picStatus
            // 
            this.picStatus.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right)));
            this.picStatus.Location = new System.Drawing.Point(5, 46);
            this.picStatus.Name = "picStatus";
            this.picStatus.Size = new System.Drawing.Size(297, 29);
            this.picStatus.TabIndex = 2;
            this.picStatus.TabStop = false;
            // 
            // prgStatus
            // 
            this.prgStatus.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.prgStatus.Location = new System.Drawing.Point(3, 102);
            this.prgStatus.Name = "prgStatus";
            this.prgStatus.Size = new System.Drawing.Size(406, 23);
            this.prgStatus.TabIndex = 1;
            // 
            // lblStatus
            // 
            this.lblStatus.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.lblStatus.Location = new System.Drawing.Point(3, 84);
            this.lblStatus.Name = "lblStatus";
            this.lblStatus.Size = new System.Drawing.Size(406, 13);
            this.lblStatus.TabIndex = 0;
            this.lblStatus.Text = "ElvaRia Digital Video Library";
            // 
            // frmLinkManager
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(444, 251);
            this.Controls.Add(this.pnlStatus);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimumSize = new System.Drawing.Size(450, 278);
            this.Name = "frmLinkManager";
            this.Text = "ElvaRia Wireless";
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.frmLinkManager_FormClosing);
            this.Load += new System.EventHandler(this.frmLinkManager_Load);
            this.pnlStatus.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.picStatus)).EndInit();
            this.ResumeLayout(false);
		}

        #endregion
    }

}
