/*
 * Shows and edits the cache conversion settings while live-tailing a general log file into a
 * read-only text box. The path-taking constructor makes sure the log file exists, loads it once,
 * and reads the server address and schedule into a ScheduleSettings object. It then watches the
 * file, and a thread-pool wait that times out every 5 seconds also reloads it. Watcher, timer and
 * UI threads all go through PopulateLog, which serializes on one mutex, reads only newly added
 * bytes and hands the text to AppendMessage for the UI thread. Control edits write straight into
 * the settings object and raise AddressChanged or ScheduleChanged; SaveSettings persists them.
 */
using System;
using System.IO;
using System.Threading;
using System.Data;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;
using System.Text;
using Microsoft.Win32;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;
using ElvaRia.Cache.Manager.Classes;
using ElvaRia.Upload.Components;
using CvHomeUser = ElvaRia.Upload.Components.CvHomeUser;

namespace ElvaRia.Cache.Manager
{
	public class ScheduleControl : System.Windows.Forms.UserControl
	{
		#region Constants

		// Icon size
		private const int ICON_WIDTH						= 24;
		// Mutext timeout
		private const int MUTEX_TIMEOUT						= 15000;

		#endregion
        #region Fields

        // Handler of user details
        private CvHomeUser hdlCntUser = null;

        // Counter for Double click
        private int intNumDblClickOnLog = 0;
        // Lock for generator
        private int intGeneratorLock = 0;

        // The file watcher for the log file monitoring
        private FileSystemWatcher m_fswWatcher;
		// Schedule settings
		private ScheduleSettings m_scsSettings;

		// General Log path
		private string m_strGeneralLogPath = string.Empty;
        // Length of the general log previous loaded
        private long m_lngPrevFileLength = 0;
        // Mutex for log file access
        private Mutex hdlMutexLog = null;
		
        // Controller of timer and handler to the state
        private CvController hdlCtrlTimer = null;
        /// <summary>
        /// Passed as the state argument of the registered wait; WaitForTimerCallbackOrTimeout never
        /// reads it.
        /// </summary>
        private Object hdlState = null;
        
        #endregion
        #region Fields for Windows Forms Designer

        private System.Windows.Forms.Label m_lblServerIP;
		private System.Windows.Forms.TextBox m_txtServerAddress;
		private System.Windows.Forms.Label m_lblConversionSchedule;
		private System.Windows.Forms.ComboBox m_cbxScheduleOptions;
		private System.Windows.Forms.RichTextBox m_rtbGeneralLog;
		private System.Windows.Forms.GroupBox m_grpGeneralStatus;
		private System.Windows.Forms.Label m_lblTopBorder;
		private System.Windows.Forms.ToolTip m_ttpInfoTip;
        private System.Windows.Forms.PictureBox m_picScheduleQuestion;
        private System.Windows.Forms.PictureBox m_picServerQuestion;
        private System.Windows.Forms.CheckBox chkWirelessEnabled;

        private System.ComponentModel.IContainer components;

		#endregion

		/// <summary>
		/// Backing delegates for the public AddressChanged and ScheduleChanged events; the add and
		/// remove accessors further down store handlers here.
		/// </summary>
		private event System.EventHandler AddressChangedEvent;
		private event System.EventHandler ScheduleChangedEvent;

		/// <summary>
		/// Constructors
		/// </summary>
		public ScheduleControl()
		{
			// This call is required by the Windows.Forms Designer.
			InitializeComponent();
            
            // Create mutex
            hdlMutexLog = new Mutex(false);

            // Create timer
            InitializeTimer();

            // Create CvHomeUser class to access user settings
            hdlCntUser = new CvHomeUser();
        }
		/// <summary>
		/// The parameterless constructor runs first, so the mutex, timer and user handler exist
		/// before anything here. The file is created before PopulateLog because PopulateLog opens
		/// it with FileMode.Open, which fails on a missing file.
		/// </summary>
		public ScheduleControl(string strGeneralLogPath) : this()
		{
			// General log file path name
			m_strGeneralLogPath = strGeneralLogPath;

            //
            // Create it if non-exists
            //
            checkLogPath(m_strGeneralLogPath);

            // Populate log
            PopulateLog(m_strGeneralLogPath);
            // Load settings
            loadSettings();
            // Setup file watcher
            setupWatcher();
			// Set control tooltips
			setTooltips();
		}

        /// <summary>
        /// Check if log files exist, create if non-exists
        /// </summary>
        private void checkLogPath(string strLogPath)
        {
            // Only a missing file is created; an existing log is left as it is.
            if (!File.Exists(strLogPath))
            {
                // File.Create returns an open stream, so it is closed at once to release the
                // handle before PopulateLog opens the file. A failure only reaches the console;
                // PopulateLog then shows its own cannot-open message in the log box.
                try
                {
                    //
                    // Create an empty file
                    //
                    File.Create(strLogPath).Close();
                }
                catch (Exception exc)
                {
                    Console.WriteLine(exc.Message);
                }
            }
        }

		/// <summary>
		/// Set control tooltips.
		/// </summary>
		private void setTooltips()
		{
			// These tips belong to the two question-mark icons, whose visibility
			// QuestionMarksEnabled switches together.
			m_ttpInfoTip.SetToolTip
			(
				m_picScheduleQuestion, 
				"Select a suitable conversion schedule. Note that the"
					+ Environment.NewLine 
					+ "conversion process can be very CPU intensive and that"
					+ Environment.NewLine
					+ "any changes you make will also affect your"
					+ Environment.NewLine
					+ "ElvaRia Online conversion schedule."
			);
			m_ttpInfoTip.SetToolTip
			(
				m_picServerQuestion, 
				"Type the IP address of your ElvaRia Library Server."
					+ Environment.NewLine 
					+ "This is the address of the computer that will serve"
					+ Environment.NewLine
					+ "incoming ElvaRia Wireless requests."
			);
		}

        #region General Functions

        /// <summary>
        /// Load settings of Cache Manager
        /// </summary>
        private void loadSettings()
        {
            // A fresh settings object is built on each load and filled from RegistryHelper.
            // UpdateFields then writes it into the controls, which fires the TextChanged and
            // SelectedIndexChanged handlers; those write the same values back into this object.
            m_scsSettings = new ScheduleSettings();
            m_scsSettings.ServerAddress = RegistryHelper.CacheServerAddress;
            m_scsSettings.Schedule = RegistryHelper.ConversionSchedule;
            //
            // Update fields
            //
            UpdateFields();
        }

        /// <summary>
        /// Initialize timer
        /// </summary>
        private void InitializeTimer()
        {
            // Only runs while no controller exists, so a second call does not register a second
            // wait.
            try
            {
                //
                // Re-create for the timer
                //
                if (hdlCtrlTimer == null)
                {
                    //
                    // Create a state to wait for timer callback until timeout
                    //
                    hdlState = new Object();
                    //
                    // Create the thread controller and register the wait operation
                    //
                    hdlCtrlTimer = new CvController();
                    // With a 5000 ms timeout and executeOnlyOnce false, the callback runs on a
                    // pool thread with blTimeout true every 5 seconds while the signal handle
                    // stays unsignaled. A signal instead invokes it with blTimeout false, which
                    // the callback ignores.
                    hdlCtrlTimer.RegisteredWaitHandle = ThreadPool.RegisterWaitForSingleObject(
                        hdlCtrlTimer.SignalHandle, 
                        new WaitOrTimerCallback(WaitForTimerCallbackOrTimeout), 
                        hdlState, 
                        5000, 
                        false);
                }
            }
            catch (Exception excErr)
            {
                //
                // Record the exception
                //
                LoggerManager<CvLogger>.RecordMessage(excErr, null, "{65E57180-DEE2-402d-8BCF-CB8C55CDB876}");
            }
        }

        /// <summary>
        /// Dispose timer
        /// </summary>
        private void DisposeTimer()
        {
            // Nulling the field after Dispose means a repeated call does nothing and a later
            // InitializeTimer call would build a fresh controller.
            try
            {
                //
                // Dispose the timer if it exists
                //
                if (hdlCtrlTimer != null)
                {
                    //
                    // Stop the periodic checking
                    //
                    hdlCtrlTimer.Dispose();
                    //
                    // Release the handler to thread controller anyway
                    //
                    hdlCtrlTimer = null;
                }
            }
            catch (Exception excErr)
            {
                //
                // Record the exception
                //
                LoggerManager<CvLogger>.RecordMessage(excErr, null, "{532DC044-C676-4682-9498-1F494AF8A31E}");
            }
        }

		/// <summary>
		/// Watches just the one log file: Path is its directory and Filter its exact file name, so
		/// events for other files in that folder never reach PopulateLog.
		/// </summary>
		private void setupWatcher()
		{
			string	strDir, strFile;

			try
			{
				//
				// Obtain path and file name
				//
				strDir  = Path.GetDirectoryName(m_strGeneralLogPath);
				strFile = Path.GetFileName(m_strGeneralLogPath);
				//
				// Create a new FileSystemWatcher and set its properties.
				//
				m_fswWatcher = new FileSystemWatcher();
				// An invalid directory throws here; the catch logs it, and the log box is then
				// refreshed only by the 5-second timer.
				m_fswWatcher.Path = strDir;
				m_fswWatcher.Filter = strFile;
				/* Watch for changes in file name, attributes, size, last write and creation time */
				m_fswWatcher.NotifyFilter = NotifyFilters.FileName
					| NotifyFilters.Attributes
					| NotifyFilters.Size
					| NotifyFilters.LastWrite
					| NotifyFilters.CreationTime ;
                //
                // Add event handlers.
                //
                m_fswWatcher.Changed += new FileSystemEventHandler(this.fswWatcher_Changed);
                // Created goes to the same handler, so a log file that is recreated is reloaded as
                // well. Both events arrive on pool threads, which is why PopulateLog takes the
                // mutex.
                m_fswWatcher.Created += new FileSystemEventHandler(this.fswWatcher_Changed);
                //
                // Begin watching
                //
                m_fswWatcher.EnableRaisingEvents = true;
			}
			catch (Exception excErr)
			{
                //
                // Record the exception
                //
                LoggerManager<CvLogger>.RecordMessage(excErr, null, "{9F445473-382B-4937-A476-02D7BE9E874E}");
			}
		}

        private void DisposeWatcher()
        {
            try
            {
                //
                // Stop the watcher
                //
                if (m_fswWatcher != null)
                {
                    // Removing with new delegate instances works because delegates compare equal
                    // by target and method.
                    m_fswWatcher.Changed -= new FileSystemEventHandler(this.fswWatcher_Changed);
                    m_fswWatcher.Created -= new FileSystemEventHandler(this.fswWatcher_Changed);
                    //
                    // Stop the watcher
                    //
                    m_fswWatcher.EnableRaisingEvents = false;
                    // Raising is switched off before Dispose so no new event starts; nulling the
                    // field makes a second call a no-op.
                    m_fswWatcher.Dispose();
                    m_fswWatcher = null;
                }
            }
            catch (Exception excErr)
            {
                //
                // Record the exception
                //
                LoggerManager<CvLogger>.RecordMessage(excErr, null, "{A7E6D9A2-E852-4b92-A6D5-5507E0B9DEB7}");
            }
        }

		/// <summary>
		/// Copies the current control values into the settings object and saves it. The XML step
		/// runs only after a successful Save, and its outcome does not change the returned value.
		/// </summary>
		public bool SaveSettings()
		{
			bool blSuccess;

            m_scsSettings.ServerAddress = m_txtServerAddress.Text;
            // SelectedIndex is cast straight to the enum, so the combo item order must match
            // ConversionSchedule's numeric values; UpdateFields maps the other way by name.
            m_scsSettings.Schedule = (ConversionSchedule)m_cbxScheduleOptions.SelectedIndex;
            //
            // Save settings
            //
            blSuccess = m_scsSettings.Save();

            //
            // Save settings to XML file
            //
            if (blSuccess)
            {
                SaveSettingsToXml();
            }

			return blSuccess;
		}

		/// <summary>
		/// Refreshes the controls from the settings object held by this control.
		/// </summary>
		public void UpdateFields()
		{
			UpdateFields(m_scsSettings);
		}

		public bool QuestionMarksEnabled
		{
			// Both icons are always toggled together, so the schedule icon's visibility stands for
			// both.
			get { return m_picScheduleQuestion.Visible; }
			set 
			{ 
				int intRightShiftAmount	= 20;	// This is the number of pixels to shift the icon to the right by
				int intWidthChange		= 45;	// This is the number of pixels to shrink the address box by
				
				// The setter does not check the current state; each assignment shifts from the
				// present layout. Showing the icons moves the label and box 20 px right and
				// narrows the box by 45 px, for example from 166 to 121 at design size. Hiding
				// reverses this, so true and false must alternate: setting true twice moves them
				// 40 px.
				if (value == true)
				{
					m_picScheduleQuestion.Visible	= true;
					m_picServerQuestion.Visible		= true;
					m_lblServerIP.Left				+= intRightShiftAmount;
					m_txtServerAddress.Left			+= intRightShiftAmount;
					m_txtServerAddress.Width		-= intWidthChange;
				}
				else
				{
					m_picScheduleQuestion.Visible	= false;
					m_picServerQuestion.Visible		= false;
					m_lblServerIP.Left				-= intRightShiftAmount;
					m_txtServerAddress.Left			-= intRightShiftAmount;
					m_txtServerAddress.Width		+= intWidthChange;
				}
			}
		}

		/// <summary>
		/// Unknown schedule values fall to index 3, the same Never run entry as NeverRun itself.
		/// </summary>
		public void UpdateFields(ScheduleSettings scsSettings)
		{
			// When the text actually differs, setting it fires txtServerAddress_TextChanged. That
			// handler copies the value into m_scsSettings, even when another settings object was
			// passed in, and raises AddressChanged.
			m_txtServerAddress.Text = scsSettings.ServerAddress;
			// Changing SelectedIndex likewise fires cbxScheduleOptions_SelectedIndexChanged, which
			// updates m_scsSettings and raises ScheduleChanged.
			switch (scsSettings.Schedule)
			{
				case ConversionSchedule.RunAllTheTime:
					m_cbxScheduleOptions.SelectedIndex = 0;
					break;
				case ConversionSchedule.Daily_6pmTo7am:
					m_cbxScheduleOptions.SelectedIndex = 1;
					break;
				case ConversionSchedule.Weekdays_6pmTo7am_AllWeekend:
					m_cbxScheduleOptions.SelectedIndex = 2;
					break;
				case ConversionSchedule.NeverRun:
					m_cbxScheduleOptions.SelectedIndex = 3;
					break;
				default:
					m_cbxScheduleOptions.SelectedIndex = 3;
					break;
			}
			
		}

        //
        // Populates the log with the contents of the given log file path
        //
        public void PopulateLog(string lpStrSrcFilePath)
        {
            // Called from the constructor on the UI thread, from the watcher with e.FullPath and
            // from the timer with the stored path. All callers share m_lngPrevFileLength, so the
            // read position carries over between them.
            FileStream              fsm = null;
            BinaryReader            brr = null;
            CvMgrEventArgs          emsg = null;

            // If the mutex is not obtained within MUTEX_TIMEOUT (15 s), this pass is skipped
            // without notice and the next watcher event or timer tick tries again. Only the branch
            // that acquired the mutex releases it.
            try
            {
                //
                // Lock mutex
                //
                if (hdlMutexLog.WaitOne(MUTEX_TIMEOUT, false))
                {
                    // FileShare.ReadWrite lets the file be opened while another writer still holds
                    // it open.
                    try
                    {
                        //
                        // Open file
                        //
                        fsm = new System.IO.FileStream(lpStrSrcFilePath, FileMode.Open, FileAccess.Read, FileShare.ReadWrite);
                        brr = new System.IO.BinaryReader(fsm);
                        //
                        StringBuilder       sbdLogs = new StringBuilder();
                        // Three cases choose what to read. First pass (stored length 0): the whole
                        // file. Grown or same size: only the tail, e.g. stored 1000 and now 1200
                        // reads 200 bytes from offset 1000, while an unchanged file reads 0 bytes,
                        // which AppendMessage skips. Shrunk, e.g. 1200 to 800: the box is cleared
                        // and all 800 bytes are read again.
                        byte[]              ba;
                        //
                        // Read all bytes in the first pass
                        //
                        if (m_lngPrevFileLength <= 0)
                        {
                            //
                            // Set the binary reader on the start of the file
                            //
                            brr.BaseStream.Position = 0;
                            //
                            // Reads those bytes
                            //
                            ba = brr.ReadBytes((int)brr.BaseStream.Length);
                        }
                        else if (brr.BaseStream.Length >= m_lngPrevFileLength)
                        {
                            //
                            // Set the binary reader at the end of previous file length
                            // This ensures that logs appends
                            //
                            brr.BaseStream.Position = m_lngPrevFileLength;
                            //
                            // Reads those bytes
                            //
                            ba = brr.ReadBytes((int)(brr.BaseStream.Length - m_lngPrevFileLength));
                        }
                        else
                        {
                            //
                            // Set the binary reader on the start of the file
                            //
                            brr.BaseStream.Position = 0;
                            //
                            // Clear all logs and reload the whole file instead
                            // 
                            if (m_rtbGeneralLog.InvokeRequired)
                            {
                                // Off the UI thread the clear is queued with BeginInvoke.
                                // AppendMessage queues its append to the same thread afterwards,
                                // so the box is cleared before the reloaded text arrives.
                                m_rtbGeneralLog.BeginInvoke(new MethodInvoker(m_rtbGeneralLog.Clear));
                            }
                            else
                            {
                                m_rtbGeneralLog.Clear();
                            }
                            //
                            // Reads those bytes
                            //
                            ba = brr.ReadBytes((int)brr.BaseStream.Length);
                        }
                        //
                        // Convert those bytes into characters then into strings
                        //
                        string str = Encoding.UTF8.GetString(ba);
                        //
                        // Replace any occurances of string "Home" with "Wireless"
                        //
                        str = str.Replace("Home", "Wireless");
                        //
                        // Replace any occurances of string "Online" with "Wireless"
                        //
                        str = str.Replace("Online", "Wireless");
                        //
                        // Continuous log append now
                        //
                        sbdLogs.Append(str);
                        //
                        // Record new file length for further update
                        //
                        m_lngPrevFileLength = brr.BaseStream.Length;
                        //
                        // Update general log
                        //
                        emsg = new CvMgrEventArgs();
                        // The renamed text is sent with the text box as sender inside
                        // CvMgrEventArgs, the exact shape AppendMessage checks for.
                        emsg.Message = sbdLogs.ToString();
                        AppendMessage(m_rtbGeneralLog, emsg);
                    }
                    catch (Exception excErr)
                    {
                        //
                        // Record the exception
                        //
                        LoggerManager<CvLogger>.RecordMessage(excErr, null, "{112437AF-2AF4-4191-A137-5D46D997CCBC}");
                        //
                        // Show the error in the log
                        //
                        emsg = new CvMgrEventArgs();
                        // Any open or read failure, including a missing file, is logged and also
                        // shown in the box. m_lngPrevFileLength keeps its old value, so the next
                        // pass resumes from there.
                        emsg.Message = "Cannot open or create log file: " + lpStrSrcFilePath + Environment.NewLine + "Please make sure that this path exists.";
                        AppendMessage(m_rtbGeneralLog, emsg);
                    }
                    finally
                    {
                        //
                        // Close reader
                        //
                        if (brr != null)
                        {
                            brr.Close();
                        }
                        //
                        // Close stream
                        //
                        if (fsm != null)
                        {
                            // Reader and stream are closed on every pass so the file is not held
                            // open between updates. The mutex is released last, after the handle
                            // is gone.
                            fsm.Close();
                        }
                        //
                        // Unlock mutex
                        //
                        hdlMutexLog.ReleaseMutex();
                    }
                }
            }
            catch (Exception excErr)
            {
                //
                // Record the exception
                //
                LoggerManager<CvLogger>.RecordMessage(excErr, null, "{A78B30A3-4B0C-4c0b-B940-F135552B7944}");
            }
        }

		/// <summary>
		/// Moves focus to the address box and selects all its text, so typing replaces the current
		/// address.
		/// </summary>
		public void InvalidateAddress()
		{
			m_txtServerAddress.Focus();
			m_txtServerAddress.SelectAll();
		}

		#endregion

		#region Windows Designer Code

		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose(bool disposing)
		{
			// Designer components are disposed only when disposing is true, but timer, watcher and
			// mutex are torn down on every call. Timer and watcher go first so no new PopulateLog
			// call starts after the mutex is closed. A call already running that then reaches the
			// mutex throws, and PopulateLog's outer catch logs it.
			if (disposing && (components != null))
			{
				components.Dispose();
			}
            //
            // Dispose our handlers
            //
            DisposeTimer();
            //
            // Dispose file watcher
            //
            DisposeWatcher();
            //
            // Dispose mutex
            //
            DisposeMutex();
            //
            // The base class
            //
            base.Dispose(disposing);
		}

        private void DisposeMutex()
        {
            try
            {
                //
                // Release mutex
                //
                if (hdlMutexLog != null)
                {
                    // Close releases the handle; nulling the field makes a repeated call a no-op.
                    hdlMutexLog.Close();
                    hdlMutexLog = null;
                }
            }
            catch (Exception excErr)
            {
                //
                // Record the exception
                //
                LoggerManager<CvLogger>.RecordMessage(excErr, null, "{341CBA44-4B35-4ba1-B4F2-E10AAC910C1D}");
            }
        }

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ScheduleControl));
            this.m_lblServerIP = new System.Windows.Forms.Label();
            this.m_txtServerAddress = new System.Windows.Forms.TextBox();
            this.m_lblConversionSchedule = new System.Windows.Forms.Label();
            this.m_cbxScheduleOptions = new System.Windows.Forms.ComboBox();
            this.m_rtbGeneralLog = new System.Windows.Forms.RichTextBox();
            this.m_grpGeneralStatus = new System.Windows.Forms.GroupBox();
            this.m_lblTopBorder = new System.Windows.Forms.Label();
            this.m_ttpInfoTip = new System.Windows.Forms.ToolTip(this.components);
            this.m_picScheduleQuestion = new System.Windows.Forms.PictureBox();
            this.m_picServerQuestion = new System.Windows.Forms.PictureBox();
            this.chkWirelessEnabled = new System.Windows.Forms.CheckBox();
            this.m_grpGeneralStatus.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.m_picScheduleQuestion)).BeginInit();
            ((System.ComponentModel.ISupportInitialize)(this.m_picServerQuestion)).BeginInit();
            this.SuspendLayout();
            // 
            // m_lblServerIP
            // 
            this.m_lblServerIP.BackColor = System.Drawing.Color.Transparent;
            this.m_lblServerIP.ForeColor = System.Drawing.SystemColors.ControlText;
            this.m_lblServerIP.Location = new System.Drawing.Point(290, 8);
            this.m_lblServerIP.Name = "m_lblServerIP";
            this.m_lblServerIP.Size = new System.Drawing.Size(164, 24);
            this.m_lblServerIP.TabIndex = 0;
            this.m_lblServerIP.Text = "Library Server IP :";
            this.m_lblServerIP.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // m_txtServerAddress
            // 
            this.m_txtServerAddress.Location = new System.Drawing.Point(292, 32);
            this.m_txtServerAddress.Name = "m_txtServerAddress";
            this.m_txtServerAddress.Size = new System.Drawing.Size(166, 20);
            this.m_txtServerAddress.TabIndex = 1;
            this.m_txtServerAddress.TextChanged += new System.EventHandler(this.txtServerAddress_TextChanged);
            // 
            // m_lblConversionSchedule
            // 
            this.m_lblConversionSchedule.BackColor = System.Drawing.Color.Transparent;
            this.m_lblConversionSchedule.ForeColor = System.Drawing.SystemColors.ControlText;
            this.m_lblConversionSchedule.Location = new System.Drawing.Point(30, 8);
            this.m_lblConversionSchedule.Name = "m_lblConversionSchedule";
            this.m_lblConversionSchedule.Size = new System.Drawing.Size(120, 24);
            this.m_lblConversionSchedule.TabIndex = 2;
            this.m_lblConversionSchedule.Text = "Conversion Schedule :";
            this.m_lblConversionSchedule.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // m_cbxScheduleOptions
            // 
            this.m_cbxScheduleOptions.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.m_cbxScheduleOptions.DropDownWidth = 216;
            this.m_cbxScheduleOptions.Items.AddRange(new object[] {
            "Run all the time.",
            "Daily (6pm to 7am).",
            "Weekdays (6pm to 7am) and all weekend.",
            "Never run."});
            this.m_cbxScheduleOptions.Location = new System.Drawing.Point(32, 32);
            this.m_cbxScheduleOptions.Name = "m_cbxScheduleOptions";
            this.m_cbxScheduleOptions.Size = new System.Drawing.Size(220, 21);
            this.m_cbxScheduleOptions.TabIndex = 0;
            this.m_cbxScheduleOptions.SelectedIndexChanged += new System.EventHandler(this.cbxScheduleOptions_SelectedIndexChanged);
            // 
            // m_rtbGeneralLog
            // 
            this.m_rtbGeneralLog.Location = new System.Drawing.Point(16, 24);
            this.m_rtbGeneralLog.Name = "m_rtbGeneralLog";
            this.m_rtbGeneralLog.ReadOnly = true;
            this.m_rtbGeneralLog.Size = new System.Drawing.Size(456, 130);
            this.m_rtbGeneralLog.TabIndex = 2;
            this.m_rtbGeneralLog.Text = "";
            this.m_rtbGeneralLog.WordWrap = false;
            this.m_rtbGeneralLog.DoubleClick += new System.EventHandler(this.m_rtbGeneralLog_DoubleClick);
            // 
            // m_grpGeneralStatus
            // 
            this.m_grpGeneralStatus.BackColor = System.Drawing.SystemColors.Control;
            this.m_grpGeneralStatus.Controls.Add(this.m_rtbGeneralLog);
            this.m_grpGeneralStatus.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.m_grpGeneralStatus.ForeColor = System.Drawing.SystemColors.ControlText;
            this.m_grpGeneralStatus.Location = new System.Drawing.Point(16, 68);
            this.m_grpGeneralStatus.Name = "m_grpGeneralStatus";
            this.m_grpGeneralStatus.Size = new System.Drawing.Size(488, 166);
            this.m_grpGeneralStatus.TabIndex = 6;
            this.m_grpGeneralStatus.TabStop = false;
            this.m_grpGeneralStatus.Text = "General Status";
            // 
            // m_lblTopBorder
            // 
            this.m_lblTopBorder.BackColor = System.Drawing.Color.Black;
            this.m_lblTopBorder.Dock = System.Windows.Forms.DockStyle.Top;
            this.m_lblTopBorder.Location = new System.Drawing.Point(0, 0);
            this.m_lblTopBorder.Name = "m_lblTopBorder";
            this.m_lblTopBorder.Size = new System.Drawing.Size(522, 1);
            this.m_lblTopBorder.TabIndex = 7;
            // 
            // m_ttpInfoTip
            // 
            this.m_ttpInfoTip.AutomaticDelay = 1000;
            this.m_ttpInfoTip.AutoPopDelay = 100000;
            this.m_ttpInfoTip.InitialDelay = 200;
            this.m_ttpInfoTip.ReshowDelay = 0;
            this.m_ttpInfoTip.ShowAlways = true;
            // 
            // m_picScheduleQuestion
            // 
            this.m_picScheduleQuestion.Image = ((System.Drawing.Image)(resources.GetObject("m_picScheduleQuestion.Image")));
            this.m_picScheduleQuestion.Location = new System.Drawing.Point(254, 31);
            this.m_picScheduleQuestion.Name = "m_picScheduleQuestion";
            this.m_picScheduleQuestion.Size = new System.Drawing.Size(23, 23);
            this.m_picScheduleQuestion.TabIndex = 8;
            this.m_picScheduleQuestion.TabStop = false;
            // 
            // m_picServerQuestion
            // 
            this.m_picServerQuestion.Image = ((System.Drawing.Image)(resources.GetObject("m_picServerQuestion.Image")));
            this.m_picServerQuestion.Location = new System.Drawing.Point(460, 31);
            this.m_picServerQuestion.Name = "m_picServerQuestion";
            this.m_picServerQuestion.Size = new System.Drawing.Size(23, 23);
            this.m_picServerQuestion.TabIndex = 9;
            this.m_picServerQuestion.TabStop = false;
            // 
            // chkWirelessEnabled
            // 
            this.chkWirelessEnabled.Font = new System.Drawing.Font("Microsoft Sans Serif", 6.75F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            this.chkWirelessEnabled.Location = new System.Drawing.Point(105, 53);
            this.chkWirelessEnabled.Name = "chkWirelessEnabled";
            this.chkWirelessEnabled.Size = new System.Drawing.Size(153, 17);
            this.chkWirelessEnabled.TabIndex = 10;
            this.chkWirelessEnabled.Text = "Enable background conversion";
            this.chkWirelessEnabled.UseVisualStyleBackColor = true;
            this.chkWirelessEnabled.CheckedChanged += new System.EventHandler(this.chkWirelessEnabled_CheckedChanged);
            // 
            // ScheduleControl
            // 
            this.BackColor = System.Drawing.SystemColors.Control;
            this.Controls.Add(this.m_picServerQuestion);
            this.Controls.Add(this.m_picScheduleQuestion);
            this.Controls.Add(this.m_lblTopBorder);
            this.Controls.Add(this.m_grpGeneralStatus);
            this.Controls.Add(this.m_cbxScheduleOptions);
            this.Controls.Add(this.m_lblConversionSchedule);
            this.Controls.Add(this.m_txtServerAddress);
            this.Controls.Add(this.m_lblServerIP);
            this.Controls.Add(this.chkWirelessEnabled);
            this.Name = "ScheduleControl";
            this.Size = new System.Drawing.Size(522, 248);
            this.Load += new System.EventHandler(this.ScheduleControl_Load);
            this.m_grpGeneralStatus.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.m_picScheduleQuestion)).EndInit();
            ((System.ComponentModel.ISupportInitialize)(this.m_picServerQuestion)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();

        }

		#region Schedule Settings 

		/// <summary>
		/// Assigning replaces the held object and pushes it into the controls at once, which also
		/// raises AddressChanged and ScheduleChanged when the values differ.
		/// </summary>
		public ScheduleSettings Settings
		{
			get { return m_scsSettings; }
			set { m_scsSettings = value; UpdateFields(m_scsSettings); }
		}
		

		#endregion
		#region Event Handlers

        /// <summary>
        /// Window Load Event Handler
        /// </summary>
        private void ScheduleControl_Load(object sender, System.EventArgs e)
        {
            // Setting Checked fires chkWirelessEnabled_CheckedChanged, which writes the same flag
            // straight back to hdlCntUser. Errors here only reach the console.
            try
            {
                //
                // Get the flag that defines whether the user wishes 
				// to have jobs converted in the background service
                //
                chkWirelessEnabled.Checked = hdlCntUser.WirelessEnabled; ;
				//
				// Set the tool tip
				//
				m_ttpInfoTip.SetToolTip(chkWirelessEnabled, "Wireless conversion will run in the background service if enabled.");
			}
            catch (Exception exc)
            {
                Console.WriteLine(exc.ToString());
            }
        }

        private void fswWatcher_Changed(object sender, System.IO.FileSystemEventArgs e)
        {
            // e.FullPath is the watched log because the filter is that one file name; this runs on
            // a pool thread.
            PopulateLog(e.FullPath);
        }

        private void txtServerAddress_TextChanged(object sender, System.EventArgs e)
        {
            // Save setting to new variable
            m_scsSettings.ServerAddress = m_txtServerAddress.Text;
            // Each keystroke updates the settings object in memory only; nothing is stored until
            // SaveSettings runs.
            OnAddressChanged(e);
        }

        private void cbxScheduleOptions_SelectedIndexChanged(object sender, System.EventArgs e)
        {
            // Save setting to new variable
            m_scsSettings.Schedule = (ConversionSchedule)m_cbxScheduleOptions.SelectedIndex;
            // The new index is kept in memory only, with the same index-to-enum cast as
            // SaveSettings.
            OnScheduleChanged(e);
        }

        private void chkWirelessEnabled_CheckedChanged(object sender, System.EventArgs e)
        {
            // Unlike the address and schedule, this flag goes to hdlCntUser at once and does not
            // wait for SaveSettings.
            hdlCntUser.WirelessEnabled = chkWirelessEnabled.Checked;
        }

        #endregion

        public event EventHandler AddressChanged
        {
            add    { AddressChangedEvent += value; }
            remove { AddressChangedEvent -= value; }
        }
        
        /// <summary>
        /// Raised synchronously on whichever thread changed the text box, after the settings object
        /// is already updated.
        /// </summary>
        protected void OnAddressChanged(EventArgs e)
        {
            if (AddressChangedEvent != null) AddressChangedEvent(this, e);
        }



        public event EventHandler ScheduleChanged
        {
            add    { ScheduleChangedEvent += value; }
            remove { ScheduleChangedEvent -= value; }
        }
        
        protected void OnScheduleChanged(EventArgs e)
        {
            if (ScheduleChangedEvent != null) ScheduleChangedEvent(this, e);
        }

        /// <summary>
        /// Callback function of WaitHandle or Timeout signal
        /// </summary>
        private void WaitForTimerCallbackOrTimeout(Object state, bool blTimeout)
        {
            try
            {
                // Only the timeout path reloads the log, so reloads repeat every 5 seconds while
                // the controller's handle stays unsignaled.
                if (blTimeout == true)
                {
                    PopulateLog(m_strGeneralLogPath);
                }
            }
            catch (Exception excErr)
            {
                //
                // Record the exception
                //
                LoggerManager<CvLogger>.RecordMessage(excErr, null, "{B915F2F8-7896-4701-87FA-EA0A9771350D}");
            }
        }

        /// <summary>
        /// Double click on log, 
        /// on second click, show the log browser
        /// </summary>
        private void m_rtbGeneralLog_DoubleClick(object sender, System.EventArgs e)
        {
            //
            // Increase
            //
            int val = intNumDblClickOnLog++;
            //
            // Show it
            //
            if (val > 0)
            {
                // The post-increment returns the old count. So the first double click (0) does
                // nothing, and the second and every later one opens the log index; this is the
                // only place the counter changes.
                ShowLogIndex();
            }
        }
        
        /// <summary>
        /// Show the log browser
        /// </summary>
        private void ShowLogIndex()
        {
            // The interlocked flag makes overlapping requests return at once instead of queueing.
            // One example is another double click while the message box pumps messages.
            string                  strPath = null;
            CvLogIndexGenerator     indexer = null;
            //
            // Only one file generation at a time
            // Other requests are ignored
            //
            if (Interlocked.CompareExchange(ref intGeneratorLock, 1, 0) == 0)
            {
                try
                {
                    //
                    // Create a log index generator on the fly
                    //
                    indexer = new CvLogIndexGenerator();
                    //
                    // Get file
                    //
                    strPath = indexer.GetLogIndexFile();
                    // An empty path means the generator produced no index file. A non-empty path
                    // goes to Process.Start, which opens it with the shell's default handler.
                    if (strPath.Length == 0)
                    {
                        MessageBox.Show
                        (
                            this,
                            string.Format("ElvaRia Wireless Manager cannot generate log index file.\r\n\r\nPlease contact your system administrator to obtain the log files."),
                            "ElvaRia Wireless Manager",
                            MessageBoxButtons.OK,
                            MessageBoxIcon.Error 
                         );
                    }
                    else
                    {
                        //
                        // Use default web browser to open the log index
                        //
                        System.Diagnostics.Process.Start(strPath);
                    }
                }
                catch (Exception excErr)
                {
                    //
                    // Record the exception
                    //
                    LoggerManager<CvLogger>.RecordMessage(excErr, null, "{D22BAE99-605B-41fe-9110-61B4D0852361}");
                }
                finally
                {
                    //
                    // Unlock is only after request completes
                    //
                    Interlocked.Exchange(ref intGeneratorLock, 0);
                }
            }
        }

        /// <summary>
        /// Append logs into text box (multithread-enabled)
        /// </summary>
        private void AppendMessage(object sender, EventArgs e)
        {
            // Returns quietly unless sender is a RichTextBox and e is a CvMgrEventArgs. It then
            // either re-posts itself to the UI thread or appends the text there.
            RichTextBox rtbLogs = null;
            CvMgrEventArgs emArgs = null;
            //
            // ignore if any parameters are invalid
            //
            try
            {
				//
				// sender is not null
				//
				if (sender == null)
				{
					return;
				}
				//
				// sender is a rich text box
				//
				if (! typeof(RichTextBox).IsAssignableFrom(sender.GetType()) )
				{
					return;
				}
				//
				// e is not null
				//
				if (e == null)
				{
					return;
				}
				//
				// e is a manager event argument
				//
				if (! typeof(CvMgrEventArgs).IsAssignableFrom(e.GetType()) )
				{
					return;
				}
				//
				// cast incoming classes
				//
				rtbLogs = (RichTextBox) sender;
				emArgs = (CvMgrEventArgs) e;

				// Off the UI thread, the same method is queued with the same arguments and the
				// returned IAsyncResult is stored on the args; the call does not wait for it to
				// finish.
				if (rtbLogs.InvokeRequired == true)
				{
					//
					// The sender is different from the thread context to the rich text box
					// so we should use invoke here
					//
					Object[] args = new Object[] {sender, emArgs};
					//
					// Start asynchronously
					//
					emArgs.AsyncResult = rtbLogs.BeginInvoke(new EventHandler(AppendMessage), args);
				}
				else
				{
					if (emArgs.Message.Length > 0)
					{
						// A message ending in "..." gets no line break, so the next message
						// continues on that line; every other message ends with CRLF. Empty
						// messages add nothing and do not scroll.
						if (emArgs.Message.EndsWith("...") == false)
						{
							//
							// Only those string is inserted with a new line
							//
							rtbLogs.AppendText(emArgs.Message + "\r\n");
						}
						else
						{							
							rtbLogs.AppendText(emArgs.Message);
						}

						//
						// Scroll to the end of text box and refresh the text box
						//
						rtbLogs.SelectionStart = rtbLogs.Text.Length;
						//
						// scroll it automatically
						//
						rtbLogs.ScrollToCaret();
						// Setting the selection start to the text length puts the caret after the
						// new text, so ScrollToCaret keeps the newest line in view.
						rtbLogs.Invalidate();
					}
				}
			}
            catch (Exception excErr)
            {
                //
                // Record the exception
                //
                LoggerManager<CvLogger>.RecordMessage(excErr, null, "{C55782DB-AD26-4416-934B-8ED974339FE5}");
            }
        }

        private void SaveSettingsToXml()
        {
            
        }

		#endregion
    }
}
