/*
 * Runs a Windows Forms window that sets when a background upload service converts and caches
 * media, and shows how far that conversion has got. On load, the form checks the service
 * executable's file version and sets the log paths. It then adds a schedule control and a log
 * viewer, and starts a file watcher on the cache folder; each change event recounts cached, failed
 * and missing items from the database and updates the viewer. A snapshot of the schedule settings
 * taken at load is compared with the live settings to enable Apply and to decide whether closing
 * needs a prompt. Apply checks the server address, saves the settings, writes an XML schedule and
 * registry values, starts or stops the service, and refreshes the wireless links, while static
 * helpers read, write and delete licence values in the registry.
 */
using System;
using System.IO;
using System.Data;
using System.Drawing;
using System.Text;
using System.Threading;
using System.Collections;
using System.Collections.Generic;
using System.ComponentModel;
using System.Diagnostics;
using System.Text.RegularExpressions;

using System.Windows.Forms;
using System.ServiceProcess;
using ElvaRiaPackageUtil;
using CaptureAndConvert.Utilities;

using ElvaRia.Upload.Manager;
using ElvaRia.Components.MediaEditor;

using ElvaRia.Cache.Manager.Classes;
using ElvaRia.Cache.Manager.Classes.Controllers;


namespace ElvaRia.Cache.Manager
{
    /// <summary>
    /// Main window of the tool. Its path fields are filled by InitializeAttributes during
    /// construction, and its child controls are created later, during the Load event, so members
    /// that touch the schedule control or log viewer only work once Load has run.
    /// </summary>
    public class CacheManager : System.Windows.Forms.Form
	{
        #region Constants

        /// <summary>
        /// Folder under the data path that GetNumberOfMissingChapters is given. It is joined by
        /// plain string concatenation, so the data path must already end in a directory separator.
        /// </summary>
        const string CV_FILE_FOLDER = "Files";
        /// <summary>
        /// Relative cache folder appended to the local cache path or, when that is empty, to the
        /// data path. Both the watcher and the progress count build the same location this way.
        /// </summary>
        const string CV_CACHE_FOLDER = @"Cache\Home\Media";
        /// <summary>
        /// Registry value under the Home key read by PerformServerAddressValidation. A missing
        /// value is treated as 1, so address validation is on unless the value is set to 0 or to
        /// text that does not parse.
        /// </summary>
        const string ADDRESS_VALIDATION_KEY_NAME = "CacheServerValidation";
        const string WIRELESS_LICENSE_KEY_NAME = "WirelessLicence";
        const string SCHOOL_LICENCE_KEY_NAME = "School Name";
        const string MINIMUM_SERVICE_VERSION = "1.1.1.0";
        /// <summary>
        /// Codec DLL looked up in the system directory by checkDivXVersion. A version below
        /// PREFERRED_DIVX_VERSION only raises an information message and never blocks loading.
        /// </summary>
        const string DIVX_FILE = "DivX.dll";
        const string PREFERRED_DIVX_VERSION = "6.8.0.0";
        /// <summary>
        /// Default conversion window: hour 18 and minute 0 give 18 * 60 + 0 = 1080 minutes past
        /// midnight as the start, and a duration of 13 hours runs from there to 07:00 the next
        /// morning.
        /// </summary>
        const int DEFAULT_START_HOUR = 18;
        const int DEFAULT_START_MINUTE = 0;
        const int DEFAULT_DURATION = 13;
        /// <summary>
        /// Frequency written into a newly created schedule row. saveConfigData overwrites it
        /// straight away from the chosen schedule.
        /// </summary>
        const int DEFAULT_FREQUENCY = 0;

        #endregion

        #region Controls & Variables

        /// <summary>
        /// Created in loadScheduleControl during Load. Its Settings object is the live state that
        /// the Apply, close and hint handlers compare against m_scsInitialSettings.
        /// </summary>
        private ScheduleControl m_sccScheduleControl;
        private ConversionLogViewer m_clvLogViewerControl;
        private HomeUserControl m_hucHomeUserControl;

        /// <summary>
        /// Created by setupProgressWatcher and torn down by DisposeProgressWatcher. It stays null
        /// if the cache folder could not be created.
        /// </summary>
        private FileSystemWatcher m_fswProgressWatcher;

        /// <summary>
        /// Root of the library data. It is set from CvNetEx in InitializeAttributes and replaced by
        /// the path argument when the second constructor is used.
        /// </summary>
        private string m_strDataPath;
        /// <summary>
        /// Database file passed to every DatabaseTools instance, both for link counts and for
        /// progress counts.
        /// </summary>
        private string strDbFilePath;
        /// <summary>
        /// When not null or empty, this replaces m_strDataPath as the base of the cache folder in
        /// setupProgressWatcher and in the progress handler.
        /// </summary>
        private string _localCacheDirPath = null;
        /// <summary>
        /// Snapshot of the settings, copied at load and again after each Apply where both saves
        /// succeed. Comparing it with the live settings enables Apply and decides whether closing
        /// needs a save prompt.
        /// </summary>
        private ScheduleSettings m_scsInitialSettings;
        /// <summary>
        /// Kept as a field so the ValidationChanged and Closed handlers can read the dialog's
        /// Cancelled and ValidLicense state.
        /// </summary>
        private WirelessLicenseSubmit m_wlsLicenseSubmit;
        private readonly string m_strLocalWebsite = "http://www.wireless-portal.example/wireless/";

        private CvHomeUser hdlCntUser = null;
        /// <summary>
        /// Set only by checkHomeUser, from the static IsUsingHome check.
        /// </summary>
        private bool m_bIsUsingHome = false;

        private System.Windows.Forms.Panel m_pnlLogoPanel;
        private System.Windows.Forms.Panel m_pnlMenuPanel;
        private System.Windows.Forms.Panel m_pnlControlPanel;
        private System.Windows.Forms.StatusBarPanel m_stbCurrentOperation;
        private System.Windows.Forms.StatusBar m_statStatusBar;
        private System.Windows.Forms.Button m_btnExportLinks;
        private System.Windows.Forms.Button m_btnApply;
        private System.Windows.Forms.Button m_btnExit;
        private System.Windows.Forms.Button btnCleanCachedData;
        private System.Windows.Forms.Label lblHomeServiceVersion;
        private System.Windows.Forms.ToolTip tipForm;

		/// <summary>
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components;

        #endregion

        #region Constructor & Intialisation

        /// <summary>
        /// Builds the designer layout first and then loads the paths. Child controls are not
        /// created until the Load event.
        /// </summary>
        public CacheManager()
		{
			InitializeComponent();
            InitializeAttributes();
		}

        /// <summary>
        /// The chained default constructor runs first and sets m_strDataPath from CvNetEx. The
        /// argument is then resolved to an absolute path and replaces that value.
        /// </summary>
        public CacheManager(string lpStrBiDirPath)
            : this()
        {           
            m_strDataPath = Path.GetFullPath(lpStrBiDirPath);
        }

        /// <summary>
        /// Reads the data, database and local cache paths from CvNetEx. The CvNetEx instance is
        /// disposed on every path, including failure.
        /// </summary>
        private void InitializeAttributes()
        {
            using (CvNetEx cvnEx = new CvNetEx())
            {
                try
                {
                    // If any of these calls throws, the fields that follow stay null. A null path
                    // then concatenates as an empty string, which leaves only the relative cache
                    // folder.
                    m_strDataPath = cvnEx.GetLibraryServerDataPath();
                    strDbFilePath = cvnEx.GetLibraryServerDatabasePath();
                    _localCacheDirPath = cvnEx.GetLibraryServerLocalCachePath();
                    hdlCntUser = new CvHomeUser();

                }
                catch (Exception ex)
                {
                    // Failures are only logged, so construction always completes even without
                    // usable paths.
                    ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{2B721863-A473-4621-822C-971802213BA5}");
                }
            }

        }

        #endregion

        #region Load & Initialisation Functions

        /// <summary>
        /// Reads the upload service executable's file version, shows it on the logo label and
        /// compares it with MINIMUM_SERVICE_VERSION. It returns false after a warning when the file
        /// cannot be read or the version is too old, and CacheManager_Load then closes the form.
        /// </summary>
        private bool checkHomeServiceVersion()
        {
            FileVersionInfo serviceInfo = null;

            string strFilePath = null;

            using (CvNetEx cvnConfig = new CvNetEx())
            {
            try
            {
                    // Path.Combine adds a separator if the directory lacks one, unlike the plain
                    // concatenation used for the log and cache paths.
                    strFilePath = Path.Combine(cvnConfig.GetLibraryServerExecutableDirPath(),
                                                                                        "ElvaRiaOnlineUploadService.exe");
                serviceInfo = FileVersionInfo.GetVersionInfo(strFilePath);
                    lblHomeServiceVersion.Text = string.Format("v {0}.{1}.{2}.{3}",
                                                                serviceInfo.FileMajorPart, serviceInfo.FileMinorPart, serviceInfo.FileBuildPart, serviceInfo.FilePrivatePart);
            }
            catch
            {
                    MessageBox.Show("Could not detect your version of the ElvaRia Online Upload Service." + Environment.NewLine +
                                    "Please reinstall the latest version of ElvaRia Wireless and try again.", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return false;
            }
            }

            // check the version - we need the minimum version of service to have the correct conversion process included
            Version vsThis = new Version(serviceInfo.FileMajorPart, serviceInfo.FileMinorPart, serviceInfo.FileBuildPart, serviceInfo.FilePrivatePart);
            Version vsPerferred = new Version(MINIMUM_SERVICE_VERSION);
            if (vsThis.CompareTo(vsPerferred) < 0)
            {
                MessageBox.Show("ElvaRia Wireless requires a ElvaRia Online Upload Service version" + Environment.NewLine +
                                "of 1.1.1.0 or higher to be installed. Please reinstall ElvaRia" + Environment.NewLine +
                                "Wireless or contact ElvaRia Support for further assistance.", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return false;
            }

            return true;
        }

        /// <summary>
        /// Copies the registry-based IsUsingHome result into a field, so it is evaluated once
        /// instead of on every read.
        /// </summary>
        private void checkHomeUser()
        {
            m_bIsUsingHome = IsUsingHome;
        }

        /// <summary>
        /// Returns true when the stored school name and wireless key verify. With no school name it
        /// warns and returns false. When the key does not verify, it deletes the stored key and
        /// shows the licence dialog modally; the result is whatever the dialog reports as
        /// ValidLicense after it closes.
        /// </summary>
        private bool validateLicense()
        {
            string lrs_licence_key = GetWirelessLicence();
            string lrs_school_name = GetSchoolLicenceName();

            if (null == lrs_school_name || lrs_school_name.Equals(string.Empty))
            {
                MessageBox.Show("ElvaRia Wireless is only available with a registered" + Environment.NewLine +
                                "copy of the ElvaRia Library Server.", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                return false;
            }
            else
            {
                ElvaRiaWebLicense lrs_wl = new ElvaRiaWebLicense();
                if (!lrs_wl.VerifyLicenseKey(lrs_school_name, lrs_licence_key))
                {
                    // The stored key is removed before the dialog opens, so a rejected key is not
                    // kept even if the user cancels.
                    deleteWirelessLicence();
                    m_wlsLicenseSubmit = new WirelessLicenseSubmit();
                    m_wlsLicenseSubmit.LicenseName = lrs_school_name;
                    m_wlsLicenseSubmit.Password = "<LICENSE_SUBMIT_PASSWORD>";
                    m_wlsLicenseSubmit.Proxy = CvNet.GetCurrentProxy();
                    // Both handlers must be attached before ShowDialog. ValidationChanged saves a
                    // good key, and Closed closes this form when the dialog was cancelled or the
                    // key stayed invalid.
                    m_wlsLicenseSubmit.ValidationChanged += new ValidationChangedHandler(wlsLicenseSubmit_ValidationChanged);
                    m_wlsLicenseSubmit.Closed += new EventHandler(wlsLicenseSubmit_Closed);
                    // ShowDialog blocks until the dialog closes, so ValidLicense below already
                    // reflects the handlers' work.
                    m_wlsLicenseSubmit.ShowDialog();

                    if (m_wlsLicenseSubmit.ValidLicense)
                    {
                        return true;
                    }
                    else
                    {
                        return false;
                    }
                }
                else
                {
                    return true;
                }
            }
        }

        /// <summary>
        /// Fills the control panel with the home user view and turns off the Export Links and Apply
        /// buttons.
        /// </summary>
        private void loadHomeUserControl()
        {
            m_hucHomeUserControl = new HomeUserControl();
            m_hucHomeUserControl.Dock = DockStyle.Fill;
            m_pnlControlPanel.Controls.Add(m_hucHomeUserControl);

            m_btnExportLinks.Enabled = false;
            m_btnApply.Enabled = false;
        }

        private void loadScheduleControl()
        {
            // The constructor receives PathTools.GeneralLogPath, so setupLogPaths must have run
            // first or the control gets whatever value the path held before.
            m_sccScheduleControl = new ScheduleControl(PathTools.GeneralLogPath);
            m_sccScheduleControl.Dock = DockStyle.Top;
            m_pnlControlPanel.Controls.Add(m_sccScheduleControl);

            // Both events lead to comparisons with m_scsInitialSettings, which is assigned only
            // after this method returns during Load. An event raised before that assignment would
            // find the snapshot null.
            m_sccScheduleControl.AddressChanged += new EventHandler(sccScheduleControl_AddressChanged);
            m_sccScheduleControl.ScheduleChanged += new EventHandler(sccScheduleControl_ScheduleChanged);
        }

        private void loadLogViewerControl()
        {
            // Takes PathTools.ConversionLogPath, which setupLogPaths sets earlier in Load.
            m_clvLogViewerControl = new ConversionLogViewer(PathTools.ConversionLogPath);
            m_clvLogViewerControl.Dock = DockStyle.Bottom;
            m_pnlControlPanel.Controls.Add(m_clvLogViewerControl);
        }

        /// <summary>
        /// Builds a Logs folder under the service executable directory and points both log paths
        /// into it. Any failure is logged, and the earlier PathTools values are left unchanged.
        /// </summary>
        private void setupLogPaths()
        {
            string libraryPathRoot = null;

            try
            {
                using (CvNetEx cvnConfig = new CvNetEx())
                {
                    // Plain concatenation: the executable directory must end in a separator, or
                    // "Logs\" would be glued onto the last folder name.
                    libraryPathRoot = cvnConfig.GetLibraryServerExecutableDirPath() + @"Logs\";
                }

                if (!Directory.Exists(libraryPathRoot))
                {
                    Directory.CreateDirectory(libraryPathRoot);
                }

                PathTools.GeneralLogPath = libraryPathRoot + "ElvaRiaHomeGeneralLog.txt";
                PathTools.ConversionLogPath = libraryPathRoot + "ElvaRiaHomeConversionLog.txt";
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{CCABA63D-3A76-4c54-80D3-C97917C89F10}");
            }
        }

        /// <summary>
        /// Works out the cache folder (local cache path first, data path otherwise) and creates it
        /// if needed. It then watches that folder for write-time and size changes and runs the
        /// progress handler once. If the folder cannot be created, it warns, zeroes the progress
        /// and turns progress display off instead of watching.
        /// </summary>
        private void setupProgressWatcher()
        {
            string strCachedFilesPath = null;

            try
            {
                if (!string.IsNullOrEmpty(_localCacheDirPath))
                {
                    strCachedFilesPath = _localCacheDirPath + CV_CACHE_FOLDER;
                }
                else
                {
                    strCachedFilesPath = m_strDataPath + CV_CACHE_FOLDER;
                }

                if (!Directory.Exists(strCachedFilesPath))
                {
                    try
                    {
                        Directory.CreateDirectory(strCachedFilesPath);
                    }
                    catch (Exception ex)
                    {
                        Console.WriteLine(ex.ToString());
                        MessageBox.Show("Could not create path: " + Environment.NewLine +
                                        strCachedFilesPath + Environment.NewLine + "Cache progress indication will be disabled.",
                                        this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        // These lines use the log viewer, so loadLogViewerControl must run before
                        // this method.
                        m_clvLogViewerControl.ConversionProgress = 0;
                        this.ProgressEnabled = false;
                        return;
                    }
                }

                m_fswProgressWatcher = new FileSystemWatcher(strCachedFilesPath);
                // Only last-write and size changes raise Changed. Creating or deleting a file
                // without writing to it does not update the progress.
                m_fswProgressWatcher.NotifyFilter = NotifyFilters.LastWrite | NotifyFilters.Size;
                // Marshals Changed onto the form's thread, so the handler can update controls
                // directly.
                m_fswProgressWatcher.SynchronizingObject = this;
                m_fswProgressWatcher.Changed += new FileSystemEventHandler(fswProgressWatcher_Changed);
                // Events start only after the handler is attached, so none are lost to a missing
                // subscription.
                m_fswProgressWatcher.EnableRaisingEvents = true;

                // Direct call so the progress shows as soon as the form loads, without waiting for
                // the first file change. The arguments are not read by the handler.
                fswProgressWatcher_Changed(this, new FileSystemEventArgs(WatcherChangeTypes.All, strCachedFilesPath, string.Empty));
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{7950ECD3-F69A-4e14-922A-350AAEF9ED14}");
            }
        }

        /// <summary>
        /// Stops events before detaching and disposing, then nulls the field, so a second call
        /// (from FormClosing and then Dispose) does nothing.
        /// </summary>
        private void DisposeProgressWatcher()
        {
            try
            {
                if (null != m_fswProgressWatcher)
                {
                    m_fswProgressWatcher.EnableRaisingEvents = false;
            // A new delegate for the same method and target compares equal, so this removes the
            // handler attached in setupProgressWatcher.
            m_fswProgressWatcher.Changed -= new FileSystemEventHandler(fswProgressWatcher_Changed);
                    m_fswProgressWatcher.Dispose();
                    m_fswProgressWatcher = null;
        }
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{985E901D-F322-46e8-9D95-721F4C573B6E}");
        }
        }

        /// <summary>
        /// Offers to start the upload service when a schedule other than NeverRun is set but the
        /// service is stopped or stopping. If the user declines or the start fails, the schedule is
        /// switched to NeverRun in the control so the shown settings match a stopped service.
        /// </summary>
        private void checkService()
        {
            ServiceController scController = new ServiceController("ElvaRia Online Upload Service");
            // Reading Settings before the try means a missing schedule control throws out of this
            // method rather than being logged here.
            ScheduleSettings scSettings = m_sccScheduleControl.Settings;
            ConversionSchedule currentSchedule = scSettings.Schedule;

            try
            {
                // if the schedule is never, the service message is not needed
                if (currentSchedule != ConversionSchedule.NeverRun)
                {
                    // Reading Status throws if the service is not installed, which the catch below
                    // logs and then continues.
                    if (scController.Status == ServiceControllerStatus.Stopped ||
                        scController.Status == ServiceControllerStatus.StopPending)
                    {
                        DialogResult drServiceQuestion = MessageBox.Show(this.Text + " has detected that the ElvaRia Online Upload Service is currently stopped." + Environment.NewLine +
                                                                            "Would you like to restart the service?", this.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question);
                        if (drServiceQuestion == DialogResult.Yes)
                        {
                            bool bStarted = StartService("ElvaRia Online Upload Service", 900000);

                            if (!bStarted)
                            {
                                MessageBox.Show("The service could not be started." + Environment.NewLine +
                                                "This error is often caused by User Account Control (UAC). Please try and start the service manually.", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);

                                // always stop the conversion process if starting up is not possible
                                scSettings.Schedule = ConversionSchedule.NeverRun;
                                m_sccScheduleControl.Settings = scSettings;
                            }
                        }
                        else
                        {
                            // Declining the restart has the same effect as a failed start: the
                            // control's schedule becomes NeverRun.
                            scSettings.Schedule = ConversionSchedule.NeverRun;
                            m_sccScheduleControl.Settings = scSettings;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{0FB9E407-2836-406c-93FB-D092328EDDD0}");
            }
        }

        /// <summary>
        /// Enables Export Links only when the database holds at least one wireless video link. A
        /// count of 0 disables it.
        /// </summary>
        private void checkWirelessLinksExist()
        {
            int intLinkCount = 0;

            // The using block releases the database before the buttons are touched.
            using (DatabaseTools dtbTools = new DatabaseTools(strDbFilePath))
            {
                intLinkCount = dtbTools.GetWirelessVideoLinkCount();
            }

            if (intLinkCount > 0)
        {
                m_btnExportLinks.Enabled = true;
        }
        else
        {
                m_btnExportLinks.Enabled = false;
        }
        }

        /// <summary>
        /// If no server address is set, the library server's address from DNS is filled in. The
        /// control's fields are refreshed and the address is marked invalid so the user reviews it.
        /// Otherwise the question marks are hidden.
        /// </summary>
        private void checkServerAddress()
        {
            ScheduleSettings currentSettings = m_sccScheduleControl.Settings;
            // Equals is called on ServerAddress itself, so this check expects an empty string
            // rather than null for "no address".
            if (currentSettings.ServerAddress.Equals(string.Empty))
            {
                CvDns cvnDns = new CvDns();
                currentSettings.ServerAddress = cvnDns.GetLibraryServerIpAddress().ToString();
                m_sccScheduleControl.UpdateFields();
                m_sccScheduleControl.InvalidateAddress();
            }
            else
            {
                m_sccScheduleControl.QuestionMarksEnabled = false;
            }
        }

        private void checkDivXVersion()
        {
            try
            {
                // get the version of DivX on the system and verify that it is installed
                FileVersionInfo divXInfo = FileVersionInfo.GetVersionInfo(Environment.SystemDirectory + @"\" + DIVX_FILE);
                // Builds a Version from the four file version parts so it can be compared
                // numerically with PREFERRED_DIVX_VERSION.
                Version vsDivX = new Version(divXInfo.FileMajorPart, divXInfo.FileMinorPart, divXInfo.FileBuildPart, divXInfo.FilePrivatePart);
                Version vsPerferred = new Version(PREFERRED_DIVX_VERSION);
                if (vsDivX.CompareTo(vsPerferred) < 0)
                {
                    MessageBox.Show("ElvaRia recommends using DivX version 6.8 or higher with" + Environment.NewLine +
                                    "ElvaRia Wireless for optimal performance. Please visit" + Environment.NewLine +
                                    "http://www.divx.com/ to get the latest version.", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
            catch
            {
                MessageBox.Show("Could not detect your version of DivX. Please visit" + Environment.NewLine +
                                "http://www.divx.com/ and install the latest version.", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        /// <summary>
        /// Asks processor and video adapter detectors for their properties and their unmet
        /// requirements. All problems are shown in one warning, processor ones first.
        /// </summary>
        private void checkDvrComponents()
        {
            try
            {
                ProcessorDetectorFactory processorDetectorFactory = new ProcessorDetectorFactory();
                VideoAdapterDetectorFactory videoadapterDetectorFactory = new VideoAdapterDetectorFactory();

                // Each factory returns its own detector, and QueryForProperties must run on it
                // before CheckDVRSystemRequirements.
                DVRSystemDetector processorDetector = processorDetectorFactory.CreateDVRSystemDetector();
                DVRSystemDetector videoadapterDetector = videoadapterDetectorFactory.CreateDVRSystemDetector();

                // process
                processorDetector.QueryForProperties();
                // The cast needs the returned list to be an ArrayList of strings; anything else
                // throws into the empty catch and no message appears.
                ArrayList processorProblems = (ArrayList)processorDetector.CheckDVRSystemRequirements();
                // video adapter
                videoadapterDetector.QueryForProperties();
                ArrayList videoadapterProblems = (ArrayList)videoadapterDetector.CheckDVRSystemRequirements();

                StringBuilder sbProcErrors = new StringBuilder();
                foreach (string str in processorProblems)
                {
                    sbProcErrors.Append(str + Environment.NewLine);
                }

                StringBuilder sbVideoErrors = new StringBuilder();
                foreach (string str in videoadapterProblems)
                {
                    sbVideoErrors.Append(str + Environment.NewLine);
                }

                // Either list being non-empty is enough to show the combined message.
                if ( (processorProblems.Count + videoadapterProblems.Count) > 0)
                {
                    MessageBox.Show("The following requirements could not be detected on your system:" + Environment.NewLine + Environment.NewLine +
                            sbProcErrors.ToString() + sbVideoErrors.ToString() + Environment.NewLine + Environment.NewLine +
                                        "ElvaRia Wireless may not run properly without these components.", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }
            }
            catch
            {
                // we don't really do anything here - if this fails, so be it
            }
        }

        /// <summary>
        /// Sets the hover text on Apply. It is called last in Load, after the other checks.
        /// </summary>
        private void InitializeTooltips()
        {
            this.tipForm.SetToolTip(m_btnApply, "Your new schedule will also be applied to Home service");
        }

        #endregion

        #region Service & Process Control

        /// <summary>
        /// Delegates to ServiceHelper with its first argument set to true and returns the helper's
        /// result.
        /// </summary>
        public bool StartService(string strName, int intTimeout)
        {
            return ElvaRia.Components.MediaEditor.ServiceHelper.StartService(true, strName);
        }

        public bool StopService(string strName, int intTimeout)
        {
            return ElvaRia.Components.MediaEditor.ServiceHelper.StopService(true, strName);
        }

        /// <summary>
        /// Stops and then starts the service. Only the start result is returned.
        /// </summary>
        public bool RestartService(string strName, int intTimeout)
        {
            ElvaRia.Components.MediaEditor.ServiceHelper.StopService(true, strName);
            return ElvaRia.Components.MediaEditor.ServiceHelper.StartService(true, strName);
        }

        /// <summary>
        /// Kills only the first running process with the given name, which is given without the
        /// ".exe" extension. With no match nothing happens, and errors such as access denied are
        /// logged.
        /// </summary>
        public void KillProcess(string strProcName)
        {
            try
            {
                Process[] p = System.Diagnostics.Process.GetProcessesByName(strProcName);
                if (p.Length > 0)
                {
                    p[0].Kill();
                }
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{645AEAFA-77C8-4c5e-A83D-A8E03B3A0472}");
            }
        }

        #endregion

        #region Settings Persistence

        /// <summary>
        /// Writes the schedule to an XML file in the service executable directory and records its
        /// path as HomeConfigFile under the Home registry key. It then stores the library data path
        /// as DataPath under the Library key. Either step failing returns false, and writing under
        /// HKEY_LOCAL_MACHINE needs rights that the running user may not have.
        /// </summary>
        public bool SaveSchedule(ConversionSchedule csdSchedule)
        {
            ConfigSet dsConfig = new ConfigSet();
            string strSaveFilePath = string.Empty;
            Microsoft.Win32.RegistryKey regKey = null;
            CvNetEx cvnConfig = null;

            try
            {
                try
                {
                    // set the registry subkey path
                    // save schedule to registry of Home server
                    string regsubkey = @"SOFTWARE\ElvaRia\ElvaRia Home";
                    // CreateSubKey opens the key if it already exists and creates it otherwise,
                    // and returns it writable.
                    regKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(regsubkey);
                    // Fills dsConfig's schedule tables before they are written out as XML below.
                    saveConfigData(dsConfig, csdSchedule);

                    cvnConfig = new CvNetEx();
                    // Plain concatenation, so the executable directory is expected to end in a
                    // separator.
                    strSaveFilePath = cvnConfig.GetLibraryServerExecutableDirPath() + "ElvaRiaHomeSyncConfig.xml";
                    dsConfig.WriteXml(strSaveFilePath);

                    string regkey = @"HomeConfigFile";
                    // The registry value is written only after WriteXml succeeds, so it never
                    // points at a file that failed to be written here.
                    regKey.SetValue(regkey, strSaveFilePath);
                }
                catch (Exception ex)
                {
                    Console.WriteLine(ex.ToString());
                    return false;
                }
                finally
                {
                    if (null != cvnConfig)
                    {
                        cvnConfig.Dispose();
                    }

                    if (null != regKey)
                    {
                        regKey.Close();
                    }
                }

                try
                {
                    // save path information to local machine isntead of exe dir
                    string regsubkey = @"SOFTWARE\ElvaRia\ElvaRia Library";
                    regKey = Microsoft.Win32.Registry.LocalMachine.CreateSubKey(regsubkey);
                    string regkey = @"DataPath";
                    // This comes from the static CvNet call, not from m_strDataPath, so a path
                    // passed to the second constructor is not what gets stored.
                    string data_Path = ElvaRiaPackageUtil.CvNet.GetLibraryServerDataPath();
                    regKey.SetValue(regkey,data_Path);
                }
                catch (Exception ex)
                {
                    Console.WriteLine(ex.ToString());
                    return false;
                }
                finally
                {
                    if (null != regKey)
                    {
                        regKey.Close();
                    }
                }
                // Reached only when both registry writes succeeded.
                return true;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                return false;
            }
            finally
            {
                if (null != regKey)
                {
                    regKey.Close();
                }
            }
        }

        /// <summary>
        /// Fills a config data set with one schedule row and seven day rows (DayOfWeek 0 to 6)
        /// holding start minutes and durations in hours. A NeverRun schedule or an unknown one
        /// writes frequency 0, Daily and RunAllTheTime write 1, and Weekdays writes 4.
        /// </summary>
        private void saveConfigData(ConfigSet dsConfig, ConversionSchedule csdSchedule)
        {
            bool bResetScheduleTime = false;

            try
            {
                if (null == dsConfig)
                {
                    dsConfig = new ConfigSet();
                }

                // configuration schedule table
                if (dsConfig.Synchronization_Schedule.Rows.Count == 0)
                {
                    dsConfig.Synchronization_Schedule.AddSynchronization_ScheduleRow(DateTime.Today.ToShortDateString(), DEFAULT_FREQUENCY);
                }
                else
                {
                    // remove extra rows
                    for (int intIndex = 1; intIndex < dsConfig.Synchronization_Schedule.Rows.Count; )
                    {
                        ConfigSet.Synchronization_ScheduleRow synRow = null;
                        synRow = (ConfigSet.Synchronization_ScheduleRow)dsConfig.Synchronization_Schedule.Rows[intIndex];

                        if (null != synRow && synRow.RowState != DataRowState.Deleted)
                        {
                            synRow.Delete();
                        }

                        if (null == synRow)
                        {
                            intIndex++;
                            continue;
                        }
                        else
                        {
                            if (synRow.RowState != DataRowState.Detached)
                            {
                                intIndex++;
                            }
                        }
                    }

                    // AcceptChanges removes the rows marked Deleted, so row 0 below is the only
                    // remaining row.
                    dsConfig.Synchronization_Schedule.AcceptChanges();
                }

                ConfigSet.Synchronization_ScheduleRow currentRow = (ConfigSet.Synchronization_ScheduleRow)dsConfig.Synchronization_Schedule.Rows[0];
                currentRow.DateModified = DateTime.Today.ToShortDateString();

                // Worked mapping: Weekdays_6pmTo7am_AllWeekend writes Frequency 4. Daily_6pmTo7am
                // and RunAllTheTime both write 1; what tells them apart is the time rows below.
                if (csdSchedule == ConversionSchedule.NeverRun)
                {
                    currentRow.Frequency = 0;
                }
                else if (csdSchedule == ConversionSchedule.Daily_6pmTo7am)
                {
                    currentRow.Frequency = 1;
                }
                else if (csdSchedule == ConversionSchedule.RunAllTheTime)
                {
                    currentRow.Frequency = 1;
                }
                else if (csdSchedule == ConversionSchedule.Weekdays_6pmTo7am_AllWeekend)
                {
                    currentRow.Frequency = 4;
                }
                else
                {
                    currentRow.Frequency = 0;
                }

                // configuration schedule time sub-table
                // count the amount of rows we have - should be 7
                bResetScheduleTime = false;
                // do the check
                if (dsConfig.Synchronization_Schedule_Time.Rows.Count != 7)
                {
                    bResetScheduleTime = true;
                }
                else
                {
                    for (int intDay = 0; intDay <= 6; intDay++)
                    {
                        bool bFoundDay = false;
                        foreach (ConfigSet.Synchronization_Schedule_TimeRow row in dsConfig.Synchronization_Schedule_Time)
                        {
                            if (row.DayOfWeek == intDay)
                            {
                                bFoundDay = true;
                                break;
                            }
                        }
                        if (!bFoundDay)
                        {
                            bResetScheduleTime = true;
                            break;
                        }
                    }
                }

                // rebuild the 7 rows if they are not all there
                if (bResetScheduleTime)
                {
                    // Clears and recreates one row per day with 18 * 60 = 1080 start minutes and
                    // the 13 hour default duration.
                    dsConfig.Synchronization_Schedule_Time.Clear();
                    for (int intDay = 0; intDay <= 6; intDay++)
                    {
                        dsConfig.Synchronization_Schedule_Time.AddSynchronization_Schedule_TimeRow(intDay, DEFAULT_START_HOUR * 60, DEFAULT_DURATION);
                    }
                }

                // set the starttime and duration variables
                double dblConvertStartTime = 0;
                double dblConvertDuration = 0;

                // enter new values
                try
                {
                    // Defaults: start 1080 minutes (18:00) and 13 hours, ending at 07:00 the next
                    // day. RunAllTheTime replaces them with start 0 and 24 hours.
                    dblConvertStartTime = (DEFAULT_START_HOUR * 60) + DEFAULT_START_MINUTE;
                    dblConvertDuration = DEFAULT_DURATION;

                    // ALL TIME uses a different start/end and duration
                    if (csdSchedule == ConversionSchedule.RunAllTheTime)
                    {
                        dblConvertStartTime = 0;
                        dblConvertDuration = 24;
                    }
                }
                catch (Exception ex)
                {
                    Console.WriteLine(ex.ToString());
                    dblConvertStartTime = (DEFAULT_START_HOUR * 60) + DEFAULT_START_MINUTE;
                    dblConvertDuration = DEFAULT_DURATION;
                }

                // save new values to all rows
                foreach (ConfigSet.Synchronization_Schedule_TimeRow row in dsConfig.Synchronization_Schedule_Time)
                {
                    // StartTime holds whole minutes past midnight; the value is a whole number, so
                    // the conversion does not round anything away.
                    row.StartTime = Convert.ToInt32(dblConvertStartTime);
                    row.Duration = dblConvertDuration;
                }

                // Weekdays has a different start/end for weekend rows
                if (csdSchedule == ConversionSchedule.Weekdays_6pmTo7am_AllWeekend)
                {
                    // for sunday
                    foreach (ConfigSet.Synchronization_Schedule_TimeRow row in dsConfig.Synchronization_Schedule_Time)
                    {
                        if (row.DayOfWeek == (int)DayOfWeek.Sunday)
                        {
                            row.StartTime = 0;
                            // Checks whether the weekday window crosses midnight: 1080 + 13 * 60 =
                            // 1860, which is more than 1440 minutes in a day.
                            if ((dblConvertStartTime + (dblConvertDuration * 60)) > 1440)
                            {
                                // The 420 minutes past midnight become 420 / 60 = 7 extra hours,
                                // so Sunday's duration is 24 + 7 = 31 hours, covering Sunday and
                                // Monday until 07:00.
                                row.Duration = 24 + (dblConvertStartTime + (dblConvertDuration * 60) - 1440) / 60;
                            }
                            else
                            {
                                row.Duration = 24;
                            }
                        }
                        else if (row.DayOfWeek == (int)DayOfWeek.Friday)
                        {
                            // Friday runs from its start to midnight: (1440 - 1080) / 60 = 6
                            // hours, computed in integer arithmetic because StartTime is an int.
                            row.Duration = (1440 - row.StartTime) / (60);
                        }
                        else if (row.DayOfWeek == (int)DayOfWeek.Saturday)
                        {
                            row.StartTime = 0;
                            row.Duration = 24;
                        }
                    }
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }
        }

        #endregion

        #region Wireless Links

        /// <summary>
        /// Rebuilds the wireless links for the given server address and returns the updater's
        /// result. A failure is logged and returns false, and the updater is disposed in every
        /// case.
        /// </summary>
        private bool updateWirelessLinks(string strAddress)
        {
            WirelessLinkUpdater wlinkUpdater = null;

            try
            {
                wlinkUpdater = new WirelessLinkUpdater(strAddress);
                return wlinkUpdater.UpdateWirelessLinks();
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{4DCFBFB1-2995-49df-8BB6-A7F1E070311B}");
                return false;
            }
            finally
            {
                if (null != wlinkUpdater)
                {
                    wlinkUpdater.Dispose();
                }
            }
        }

        #endregion

        #region Static Members

        /// <summary>
        /// True when HomeChecker finds the home setup recorded in the registry. A new checker is
        /// created on every read.
        /// </summary>
        public static bool IsUsingHome
        {
            get
            {
                HomeChecker hmcChecker = new HomeChecker();

                if (hmcChecker.CheckFromRegistry())
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
        }

        /// <summary>
        /// Same check as validateLicense but with no dialog. An empty school name or a key that
        /// fails verification returns false, and a failing key is also deleted from the registry as
        /// a side effect of reading this property.
        /// </summary>
        public static bool HasValidLicence
        {
            get
            {
                string lrs_licence_key = GetWirelessLicence();
                string lrs_school_name = GetSchoolLicenceName();

                if (null == lrs_school_name || lrs_school_name.Equals(string.Empty))
                {
                    return false;
                }
                else
                {
                    ElvaRiaWebLicense lrs_wl = new ElvaRiaWebLicense();
                    if (!lrs_wl.VerifyLicenseKey(lrs_school_name, lrs_licence_key))
                    {
                        deleteWirelessLicence();
                        return false;
                    }
                    else
                    {
                        return true;
                    }
                }
            }
        }

        /// <summary>
        /// True only when a wireless key value is stored and not empty. It does not verify the key.
        /// </summary>
        public static bool DoesLicenceExist
        {
            get
            {
                string strLicence = GetWirelessLicence();
                if (strLicence == null || strLicence.Equals(string.Empty))
                {
                    return false;
                }
                else
                {
                    return true;
                }
            }
        }

        /// <summary>
        /// Reads the school name from the Library key and returns an empty string rather than null
        /// when the key or value is missing. OpenSubKey returns null for a missing key, so GetValue
        /// then throws and the catch leaves the empty default.
        /// </summary>
        public static string GetSchoolLicenceName()
        {
            string strLicence = string.Empty;
            Microsoft.Win32.RegistryKey regKey = Microsoft.Win32.Registry.LocalMachine;

            try
            {
                // The key is opened writable even though it is only read, so this read can fail
                // where a read-only open would succeed.
                regKey = regKey.OpenSubKey(@"SOFTWARE\ElvaRia\ElvaRia Library", true);
                strLicence = (string)regKey.GetValue(SCHOOL_LICENCE_KEY_NAME, string.Empty);
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
            }
            finally
            {
                if (null != regKey)
                {
                    regKey.Close();
                }
            }

            // Guards against a stored value that is null, so callers only ever need to check for
            // empty.
            if (null == strLicence)
            {
                strLicence = string.Empty;
            }

            return strLicence;
        }

        /// <summary>
        /// Same read pattern as GetSchoolLicenceName, for the wireless key value.
        /// </summary>
        public static string GetWirelessLicence()
        {
            string strLicence = string.Empty;
            Microsoft.Win32.RegistryKey regKey = Microsoft.Win32.Registry.LocalMachine;

            try
            {
                regKey = regKey.OpenSubKey(@"SOFTWARE\ElvaRia\ElvaRia Library", true);
                strLicence = (string)regKey.GetValue(WIRELESS_LICENSE_KEY_NAME, string.Empty);
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
            }
            finally
            {
                if (null != regKey)
                {
                    regKey.Close();
                }
            }

            if (null == strLicence)
            {
                strLicence = string.Empty;
            }

            return strLicence;
        }

        /// <summary>
        /// Stores the key under the Library key. If the key is missing or not writable, the error
        /// is only printed and nothing is saved.
        /// </summary>
        public static void SaveWirelessLicence(string licence)
        {
            Microsoft.Win32.RegistryKey regKey = Microsoft.Win32.Registry.LocalMachine;

            try
            {
                regKey = regKey.OpenSubKey(@"SOFTWARE\ElvaRia\ElvaRia Library", true);
                regKey.SetValue(WIRELESS_LICENSE_KEY_NAME, licence);
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
            }
            finally
            {
                if (null != regKey)
                {
                    regKey.Close();
                }
            }
        }

        /// <summary>
        /// Removes the stored wireless key. The false argument stops DeleteValue from throwing when
        /// the value is already absent.
        /// </summary>
        private static void deleteWirelessLicence()
        {
            Microsoft.Win32.RegistryKey regKey = Microsoft.Win32.Registry.LocalMachine;

            try
            {
                regKey = regKey.OpenSubKey(@"SOFTWARE\ElvaRia\ElvaRia Library", true);
                regKey.DeleteValue(WIRELESS_LICENSE_KEY_NAME, false);
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
            }
            finally
            {
                if (null != regKey)
                {
                    regKey.Close();
                }
            }
        }

        #endregion

        #region Properties

        /// <summary>
        /// Forwards to the log viewer, so it needs loadLogViewerControl to have run.
        /// </summary>
        public bool ProgressEnabled
        {
            get
            {
                return m_clvLogViewerControl.ProgressEnabled;
            }
            set
            {
                m_clvLogViewerControl.ProgressEnabled = value;
            }
        }

        /// <summary>
        /// Reads and writes the first status bar panel, the current-operation panel added by the
        /// designer code.
        /// </summary>
        public string StatusText
        {
            get
            {
                return m_statStatusBar.Panels[0].Text;
            }
            set
            {
                m_statStatusBar.Panels[0].Text = value;
            }
        }

        #endregion

        #region Address Validation

        /// <summary>
        /// Decides whether Apply must check the server address. A missing value means yes, a value
        /// that parses to more than 0 means yes, and 0 or unparsable text means no. If the Home key
        /// itself cannot be opened, the catch logs and also answers yes.
        /// </summary>
        public bool PerformServerAddressValidation()
        {
            int intValue;
            Microsoft.Win32.RegistryKey regKey = null;

            try
            {
                regKey = Microsoft.Win32.Registry.LocalMachine.OpenSubKey(@"SOFTWARE\ElvaRia\ElvaRia Home", true);

                // OpenSubKey returns null when the Home key is absent, so this line throws and the
                // catch returns true.
                if (regKey.GetValue(ADDRESS_VALIDATION_KEY_NAME) == null)
                {
                    intValue = 1;
                }
                else
                {
                    // When TryParse fails, it sets intValue to 0, so text such as "off" disables
                    // validation.
                    int.TryParse(regKey.GetValue(ADDRESS_VALIDATION_KEY_NAME).ToString(), out intValue);
                }

                if (intValue > 0)
                {
                    return true;
                }
                else
                {
                    return false;
                }
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{65913889-2D31-4d7c-BDA7-15350C60D490}");
                return true;
            }
            finally
            {
                if (null != regKey)
                {
                    regKey.Close();
                }
            }
        }

        public bool IsValidIPv4Address(string strAddress)
        {
            try
            {
                // The anchors ^ and $ make the whole string match, so trailing text such as a port
                // number fails.
                string strRegularExpressionPattern = @"^([1-9]|[1-9][0-9]|1[0-9][0-9]|2[0-4][0-9]|25[0-5])(\.([0-9]|[1-9][0-9]|1[0-9][0-9]|2[0-4][0-9]|25[0-5])){3}$";
                Regex reIpRegex = new Regex(strRegularExpressionPattern);
                bool bIsValid = false;

                // Only an empty string is caught here. A null argument makes IsMatch throw, and
                // the catch returns false.
                if (strAddress == "")
                {
                    bIsValid = false;
                }
                else
                {
                    bIsValid = reIpRegex.IsMatch(strAddress, 0);
                }
                return bIsValid;
            }

            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{B69AB589-A349-43e8-A8E0-5524014DE151}");
                return false;
            }
        }

        /// <summary>
        /// Rejects an empty server address, then asks CvDns whether the server address is local. On
        /// failure it warns, sets the status text and marks the address field invalid. The passed
        /// settings are checked only for emptiness.
        /// </summary>
        private bool validateServerAddress(ScheduleSettings currentSettings)
        {
            try
            {
                if (string.IsNullOrEmpty(currentSettings.ServerAddress))
                {
                    MessageBox.Show("You must provide a valid server address to proceed.", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    this.StatusText = "Settings not saved. Please enter a valid server address.";
                    m_sccScheduleControl.InvalidateAddress();
                    return false;
                }
                else
                {
                    CvDns cv_Dns = new CvDns();
                    if(!cv_Dns.IsServerIpAddressLocal())
                    {
                        // The library server's address from DNS is offered as an example in the
                        // message when one is found. A null result gives the shorter message.
                        System.Net.IPAddress ipInformation = cv_Dns.GetLibraryServerIpAddress();

                        string strMessage;
                        if (ipInformation == null)
                        {
                            strMessage = "Please enter a valid local server address.";
                        }
                        else
                        {
                            strMessage = "Please enter a valid local server address." + Environment.NewLine +
                                         "For example: " + ipInformation.ToString();
                        }

                        MessageBox.Show(strMessage, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                        this.StatusText = "Settings not saved. Please enter a valid server address.";
                        m_sccScheduleControl.InvalidateAddress();
                        return false;
                    }
                }

                return true;
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{5F6AF82D-A8CB-424b-BF1A-B3F32E41A280}");
                return false;
            }
        }

        #endregion

        #region Component Designer Generated Code
		/// <summary>
		/// Clean up any resources being used.
		/// </summary>
		protected override void Dispose( bool disposing )
		{
			// The designer container is disposed only on an explicit Dispose, not during
			// finalization.
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}

            // Runs for both the explicit and the finalizer path. It does nothing if FormClosing
            // already disposed the watcher.
            DisposeProgressWatcher();
			base.Dispose( disposing );

			// Forces a full garbage collection every time the form is disposed.
			GC.Collect();
		}

		#region Windows Form Designer generated code
		/// <summary>
		/// Required method for Designer support - do not modify
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CacheManager));
            this.m_pnlLogoPanel = new System.Windows.Forms.Panel();
            this.lblHomeServiceVersion = new System.Windows.Forms.Label();
            this.m_pnlMenuPanel = new System.Windows.Forms.Panel();
            this.btnCleanCachedData = new System.Windows.Forms.Button();
            this.m_btnExit = new System.Windows.Forms.Button();
            this.m_btnApply = new System.Windows.Forms.Button();
            this.m_btnExportLinks = new System.Windows.Forms.Button();
            this.m_statStatusBar = new System.Windows.Forms.StatusBar();
            this.m_stbCurrentOperation = new System.Windows.Forms.StatusBarPanel();
            this.m_pnlControlPanel = new System.Windows.Forms.Panel();
            this.tipForm = new System.Windows.Forms.ToolTip(this.components);
            this.m_pnlLogoPanel.SuspendLayout();
            this.m_pnlMenuPanel.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.m_stbCurrentOperation)).BeginInit();
            this.SuspendLayout();
            // 
            // m_pnlLogoPanel
            // 
            this.m_pnlLogoPanel.BackgroundImage = ((System.Drawing.Image)(resources.GetObject("m_pnlLogoPanel.BackgroundImage")));
            this.m_pnlLogoPanel.Controls.Add(this.lblHomeServiceVersion);
            this.m_pnlLogoPanel.Cursor = System.Windows.Forms.Cursors.Hand;
            this.m_pnlLogoPanel.Dock = System.Windows.Forms.DockStyle.Top;
            this.m_pnlLogoPanel.Location = new System.Drawing.Point(0, 0);
            this.m_pnlLogoPanel.Name = "m_pnlLogoPanel";
            this.m_pnlLogoPanel.Size = new System.Drawing.Size(522, 65);
            this.m_pnlLogoPanel.TabIndex = 0;
            this.m_pnlLogoPanel.MouseLeave += new System.EventHandler(this.pnlLogoPanel_MouseLeave);
            this.m_pnlLogoPanel.Click += new System.EventHandler(this.pnlLogoPanel_Click);
            this.m_pnlLogoPanel.MouseEnter += new System.EventHandler(this.pnlLogoPanel_MouseEnter);
            // 
            // lblHomeServiceVersion
            // 
            this.lblHomeServiceVersion.Anchor = (System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Right);
            this.lblHomeServiceVersion.BackColor = System.Drawing.Color.Transparent;
            this.lblHomeServiceVersion.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, 0);
            this.lblHomeServiceVersion.ForeColor = System.Drawing.Color.Black;
            this.lblHomeServiceVersion.Location = new System.Drawing.Point(440, 44);
            this.lblHomeServiceVersion.Name = "lblHomeServiceVersion";
            this.lblHomeServiceVersion.Size = new System.Drawing.Size(55, 23);
            this.lblHomeServiceVersion.TabIndex = 0;
            this.lblHomeServiceVersion.Text = "v 1.2.7.3";
            this.lblHomeServiceVersion.TextAlign = System.Drawing.ContentAlignment.MiddleRight;
            // 
            // m_pnlMenuPanel
            // 
            
            this.m_pnlMenuPanel.Controls.Add(this.btnCleanCachedData);
            this.m_pnlMenuPanel.Controls.Add(this.m_btnExit);
            this.m_pnlMenuPanel.Controls.Add(this.m_btnApply);
            this.m_pnlMenuPanel.Controls.Add(this.m_btnExportLinks);
            this.m_pnlMenuPanel.Controls.Add(this.m_statStatusBar);
            this.m_pnlMenuPanel.Dock = System.Windows.Forms.DockStyle.Bottom;
            this.m_pnlMenuPanel.Location = new System.Drawing.Point(0, 513);
            this.m_pnlMenuPanel.Name = "m_pnlMenuPanel";
            this.m_pnlMenuPanel.Size = new System.Drawing.Size(522, 62);
            this.m_pnlMenuPanel.TabIndex = 1;
            // 
            // btnCleanCachedData
            // 
            this.btnCleanCachedData.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btnCleanCachedData.Location = new System.Drawing.Point(156, 12);
            this.btnCleanCachedData.Name = "btnCleanCachedData";
            this.btnCleanCachedData.Size = new System.Drawing.Size(112, 23);
            this.btnCleanCachedData.TabIndex = 2;
            this.btnCleanCachedData.Text = "Clean Cache";
            this.btnCleanCachedData.Click += new System.EventHandler(this.btnCleanCachedData_Click);
            this.btnCleanCachedData.MouseHover += new System.EventHandler(this.btnCleanCachedData_MouseHover);
            // 
            // m_btnExit
            // 
            this.m_btnExit.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.m_btnExit.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.m_btnExit.Location = new System.Drawing.Point(392, 12);
            this.m_btnExit.Name = "m_btnExit";
            this.m_btnExit.Size = new System.Drawing.Size(112, 23);
            this.m_btnExit.TabIndex = 4;
            this.m_btnExit.Text = "Close";
            this.m_btnExit.Click += new System.EventHandler(this.btnExit_Click);
            this.m_btnExit.MouseHover += new System.EventHandler(this.btnExit_MouseHover);
            // 
            // m_btnApply
            // 
            this.m_btnApply.Enabled = false;
            this.m_btnApply.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.m_btnApply.Location = new System.Drawing.Point(274, 12);
            this.m_btnApply.Name = "m_btnApply";
            this.m_btnApply.Size = new System.Drawing.Size(112, 23);
            this.m_btnApply.TabIndex = 3;
            this.m_btnApply.Text = "Apply";
            this.m_btnApply.Click += new System.EventHandler(this.btnApply_Click);
            this.m_btnApply.MouseEnter += new System.EventHandler(this.btnApply_MouseEnter);
            // 
            // m_btnExportLinks
            // 
            this.m_btnExportLinks.Enabled = false;
            this.m_btnExportLinks.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.m_btnExportLinks.Location = new System.Drawing.Point(16, 12);
            this.m_btnExportLinks.Name = "m_btnExportLinks";
            this.m_btnExportLinks.Size = new System.Drawing.Size(112, 23);
            this.m_btnExportLinks.TabIndex = 1;
            this.m_btnExportLinks.Text = "Export Links...";
            this.m_btnExportLinks.Click += new System.EventHandler(this.btnExportLinks_Click);
            this.m_btnExportLinks.MouseEnter += new System.EventHandler(this.btnExportLinks_MouseEnter);
            // 
            // m_statStatusBar
            // 
            this.m_statStatusBar.Location = new System.Drawing.Point(0, 42);
            this.m_statStatusBar.Name = "m_statStatusBar";
            this.m_statStatusBar.Panels.AddRange(new System.Windows.Forms.StatusBarPanel[] {
            this.m_stbCurrentOperation});
            this.m_statStatusBar.ShowPanels = true;
            this.m_statStatusBar.Size = new System.Drawing.Size(522, 20);
            this.m_statStatusBar.SizingGrip = false;
            this.m_statStatusBar.TabIndex = 0;
            // 
            // m_stbCurrentOperation
            // 
            this.m_stbCurrentOperation.AutoSize = System.Windows.Forms.StatusBarPanelAutoSize.Spring;
            this.m_stbCurrentOperation.Name = "m_stbCurrentOperation";
            this.m_stbCurrentOperation.Width = 522;
            // 
            // m_pnlControlPanel
            // 
            this.m_pnlControlPanel.Dock = System.Windows.Forms.DockStyle.Fill;
            this.m_pnlControlPanel.Location = new System.Drawing.Point(0, 65);
            this.m_pnlControlPanel.Name = "m_pnlControlPanel";
            this.m_pnlControlPanel.Size = new System.Drawing.Size(522, 448);
            this.m_pnlControlPanel.TabIndex = 1;
            // 
            // CacheManager
            // 
            this.AcceptButton = this.m_btnApply;
            this.AutoScaleBaseSize = new System.Drawing.Size(5, 13);
            this.CancelButton = this.m_btnExit;
            this.ClientSize = new System.Drawing.Size(522, 575);
            this.Controls.Add(this.m_pnlControlPanel);
            this.Controls.Add(this.m_pnlMenuPanel);
            this.Controls.Add(this.m_pnlLogoPanel);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedSingle;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.Name = "CacheManager";
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "ElvaRia Wireless";
            this.Load += new System.EventHandler(this.CacheManager_Load);
            this.Closing += new System.ComponentModel.CancelEventHandler(this.CacheManager_Closing);
            this.FormClosing += new System.Windows.Forms.FormClosingEventHandler(this.CacheManager_FormClosing);
            this.m_pnlLogoPanel.ResumeLayout(false);
            this.m_pnlMenuPanel.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.m_stbCurrentOperation)).EndInit();
            this.ResumeLayout(false);

		}
		#endregion

        #endregion

        #region Main

        /// <summary>
        /// Windows Forms and its common dialogs need a single-threaded apartment on the UI thread.
        /// </summary>
        [STAThread]
        static void Main()
        {
            Application.EnableVisualStyles();
            Application.DoEvents(); // VS.NET fix for visual styles

            try
            {
                // One logger is created and then assigned to the other logger types, so they all
                // write to the same log.
                ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.InitializeLogger();
                ElvaRiaPackageUtil.Log.LoggerManager<ElvaRia.Upload.Components.CvLogger>.Logger = ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.Logger;
                ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.Logger = ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.Logger;
                ElvaRiaPackageUtil.Log.LoggerManager<ElvaRia.Upload.Manager.ManagerLogger>.Logger = ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.Logger;
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }

            // Blocks until the form closes. The logger is closed only after the message loop ends.
            Application.Run(new CacheManager());

            try
            {
                ElvaRiaPackageUtil.Log.LoggerManager<ElvaRiaPackageUtil.CvLogger>.CloseLogger();
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
            }
        }

        #endregion

        #region GUI Events - Buttons

        /// <summary>
        /// Disables Apply, validates the address when the registry asks for it and saves the
        /// control settings and the schedule. It then starts or stops the service to match the
        /// schedule, reports the save result and refreshes the wireless links and the export
        /// button. The service change is made even when saving fails.
        /// </summary>
        private void btnApply_Click(object sender, System.EventArgs e)
        {
            try
            {
                ScheduleSettings currentSettings = m_sccScheduleControl.Settings;
                // If validation returns early, Apply stays disabled until a settings change event
                // re-enables it.
                m_btnApply.Enabled = false;
                this.StatusText = "Saving...";

                // Only when PerformServerAddressValidation says so is the address checked;
                // otherwise any address is saved as entered.
                if (PerformServerAddressValidation())
                {
                    if (!validateServerAddress(currentSettings))
                    {
                        return;
                    }
                }

                // Both saves run even if the first fails, because both results are computed before
                // they are tested.
                bool bSaveSettings = m_sccScheduleControl.SaveSettings();
                bool bSaveSchedule = SaveSchedule(currentSettings.Schedule);
                bool bMakeServiceChange = false;

                // if the schedule has been disabled, stop the service
                if (currentSettings.Schedule == ConversionSchedule.NeverRun)
                {
                    bMakeServiceChange = StopService("ElvaRia Online Upload Service", 900000);
                }
                else
                {
                    bMakeServiceChange = StartService("ElvaRia Online Upload Service", 900000);
                }

                // clear the status bar
                this.StatusText = string.Empty;

                // The snapshot is updated only when both saves succeed, so after a partial failure
                // the settings still count as changed. CacheManager_Closing relies on this to
                // decide whether to close.
                if (bSaveSettings && bSaveSchedule)
                {
                    this.StatusText = "Settings saved.";
                    m_scsInitialSettings.CopySettings(currentSettings);
                }
                else
                {
                    MessageBox.Show("The settings could not be saved. Please contact" + Environment.NewLine +
                                    "ElvaRia Support.", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                    this.StatusText = "Settings could not be saved.";
                }

                // Stopping failed for NeverRun, so the service process is killed directly.
                if (!bMakeServiceChange && currentSettings.Schedule == ConversionSchedule.NeverRun)
                {
                    // the service could not be stopped, so the process needs manual termination
                    KillProcess("ElvaRiaOnlineUploadService");
                }
                else if (!bMakeServiceChange && currentSettings.Schedule != ConversionSchedule.NeverRun)
                {
                    MessageBox.Show("The cache service could not be started. Please try" + Environment.NewLine +
                                    "to start the service manually.", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                }

                // Runs after every Apply, whatever the save or service outcome, and its result is
                // ignored.
                updateWirelessLinks(currentSettings.ServerAddress);
                // Recounts the links so Export Links matches what updateWirelessLinks just wrote.
                checkWirelessLinksExist();
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{88628F3A-4FFD-48db-9480-EB560B6273A5}");
            }
        }

        /// <summary>
        /// Hover hint for Apply, shown in the status bar.
        /// </summary>
        private void btnApply_MouseEnter(object sender, System.EventArgs e)
        {
            try
            {
                StatusText = "Click Apply to save your current settings.";
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{DF912422-DBEC-498f-8B4A-B4BB03AEA6CD}");
            }
        }

        /// <summary>
        /// Recomputes conversion progress from the database whenever a file in the cache folder
        /// changes. It is also called directly once at setup. The watcher's SynchronizingObject is
        /// the form, so Changed is raised on the UI thread.
        /// </summary>
        void fswProgressWatcher_Changed(object sender, FileSystemEventArgs e)
        {
            int intUndecidedFiles = 0;
            int intDecidedFiles = 0;
            int totalMediaNumber = 0;
            int intUncacheableFiles = 0;
            int intMissingChapters = 0;
            int intCachedFiles = 0;
            int intCacheProgress = 0;

            string strCachedFilesPath = null;
            string strConversionMessage = null;
            string strFileDescriptor = null;
            DatabaseTools dtbTools = null;

            try
            {
                // A new database connection is opened on every change event and disposed in the
                // finally block.
                dtbTools = new DatabaseTools(strDbFilePath);

                intUndecidedFiles = dtbTools.GetNumberOfUndecidedFiles();
                intDecidedFiles = dtbTools.GetNumberOfDecidedFiles();
                // The total counts undecided plus decided files; the cached count is measured
                // against it.
                totalMediaNumber = intUndecidedFiles + intDecidedFiles;
                
                if(!string.IsNullOrEmpty(this._localCacheDirPath))
                {
                    strCachedFilesPath = this._localCacheDirPath + CV_CACHE_FOLDER;
                }
                else
                {
                    strCachedFilesPath = m_strDataPath + CV_CACHE_FOLDER;
                }
                // Counted against the same cache folder that the watcher observes, chosen the same
                // way as in setupProgressWatcher.
                intCachedFiles = dtbTools.GetNumberOfCachedFiles(strCachedFilesPath);
                intUncacheableFiles = dtbTools.GetNumberOfUncacheableFiles();
                // Missing chapters are looked up under the data path's Files folder, even when a
                // local cache path is set.
                intMissingChapters = dtbTools.GetNumberOfMissingChapters(m_strDataPath + CV_FILE_FOLDER);

                // With no media at all, no message is built and the viewer keeps its previous text
                // and value.
                if (intCachedFiles >= 0 && totalMediaNumber > 0)
                {
                    // Integer percentage, rounded down: 3 cached of 8 gives 300 / 8 = 37. If the
                    // cached count ever exceeded the total, the value would go past 100.
                    intCacheProgress = (intCachedFiles * 100) / totalMediaNumber;

                    // The plural follows the total, not the cached count, so "1 of 2 chapters"
                    // reads correctly.
                    if (totalMediaNumber > 1)
                    {
                        strFileDescriptor = "chapters";
                    }
                    else
                    {
                        strFileDescriptor = "chapter";
                    }
                    // For example: "3 of 8 chapters converted (37%)". Failed and missing counts
                    // are then appended as extra sentences.
                    strConversionMessage = string.Format("{0} of {1} {2} converted ({3}%)", intCachedFiles, totalMediaNumber, strFileDescriptor, intCacheProgress);

                    if (intUncacheableFiles > 0)
                    {
                        if (intUncacheableFiles > 1)
                        {
                            strFileDescriptor = "chapters have";
                        }
                        else
                        {
                            strFileDescriptor = "chapter has";
                        }
                        strConversionMessage = string.Format("{0}. {1} {2} failed with compression errors.", strConversionMessage, intUncacheableFiles, strFileDescriptor);
                    }

                    if (intMissingChapters > 0)
                    {
                        strConversionMessage = string.Format("{0}. {1} missing.", strConversionMessage, intMissingChapters);
                    }
                }

                if (null != strConversionMessage)
                {
                    m_clvLogViewerControl.ConversionProgressText = strConversionMessage;
                    m_clvLogViewerControl.ConversionProgress = Convert.ToInt32(intCacheProgress);
                }
            }
            catch (Exception ex)
            {
                // On any database error the bar is reset to 0, but the text keeps its previous
                // value.
                Console.WriteLine(ex.ToString());
                m_clvLogViewerControl.ConversionProgress = 0;
            }
            finally
            {
                if (null != dtbTools)
                {
                    dtbTools.Dispose();
                }
            }

            // Runs after the finally block, so it opens its own connection once the first one has
            // been released.
            checkWirelessLinksExist();
        }

        /// <summary>
        /// Enables Apply only while the live settings differ from the snapshot. Changing an address
        /// back to its saved value disables the button again.
        /// </summary>
        private void sccScheduleControl_AddressChanged(object sender, System.EventArgs e)
        {
            ScheduleSettings scsCurrentSettings = m_sccScheduleControl.Settings;
            if (m_scsInitialSettings.HasDifferentSettings(scsCurrentSettings))
            {
                m_btnApply.Enabled = true;
            }
            else
            {
                m_btnApply.Enabled = false;
            }
        }

        /// <summary>
        /// Applies the same Apply-button rule as an address change, then describes the chosen
        /// schedule in the status bar.
        /// </summary>
        private void sccScheduleControl_ScheduleChanged(object sender, System.EventArgs e)
        {
            try
            {
                ScheduleSettings scsCurrentSettings = m_sccScheduleControl.Settings;
                if (m_scsInitialSettings.HasDifferentSettings(scsCurrentSettings))
                {
                    m_btnApply.Enabled = true;
                }
                else
                {
                    m_btnApply.Enabled = false;
                }

                // A schedule value not covered below gets a generic message instead of leaving the
                // old text.
                switch (scsCurrentSettings.Schedule)
                {
                    case ConversionSchedule.RunAllTheTime:
                        StatusText = "The conversion process will run whenever the computer is on.";
                        break;

                    case ConversionSchedule.Daily_6pmTo7am:
                        StatusText = "The conversion process will start every night at 6pm, and complete at 7am the following morning.";
                        break;

                    case ConversionSchedule.Weekdays_6pmTo7am_AllWeekend:
                        StatusText = "The conversion process will start and 6pm and finish at 7am on weekdays, but run all weekend.";
                        break;

                    case ConversionSchedule.NeverRun:
                        StatusText = "The conversion process will never run.";
                        break;

                    default:
                        StatusText = "Unknown schedule selection was made.";
                        break;
                }
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{CD84FF91-C5FE-47de-A49B-AABF8C301817}");
            }
        }

        /// <summary>
        /// Asks for a target file, adds ".xls" when the name has no extension, exports the wireless
        /// links with the stored cache server address and opens the result with its associated
        /// program. Cancelling the dialog returns before anything is exported.
        /// </summary>
        private void btnExportLinks_Click(object sender, System.EventArgs e)
        {          
            string fileSavePath = null;

            SaveFileDialog saveFileDialog = new SaveFileDialog();

            saveFileDialog.Filter = "All files (*.*)|*.*|Excel Workbook (*.xls)|*.xls";
            // FilterIndex is 1-based, so 2 preselects the workbook filter rather than "All files".
            saveFileDialog.FilterIndex = 2;
            saveFileDialog.RestoreDirectory = true;

            if (saveFileDialog.ShowDialog() == DialogResult.OK)
            {
                if (!Path.HasExtension(saveFileDialog.FileName))
                {
                    saveFileDialog.FileName += ".xls";
                }
                fileSavePath = saveFileDialog.FileName;
            }
            else
            {
                return;
            }

            try
            {
                CvExcelExporter cvExcelExporter = new CvExcelExporter();

                // The address comes from RegistryHelper, not from the schedule control, so unsaved
                // edits in the form are not used. The exporter's returned path replaces the chosen
                // one, and it is the returned path that is checked and opened.
                fileSavePath = cvExcelExporter.ExportWirelessLinksToExcel(fileSavePath, RegistryHelper.CacheServerAddress);

                if (File.Exists(fileSavePath))
                {
                    try
                    {
                        // Process.Start with a file path opens it through the shell's file
                        // association. The catch covers a machine with no program registered for
                        // the file type.
                        Process.Start(fileSavePath);
                    }
                    catch (Exception ex)
                    {
                        Console.WriteLine(ex.ToString());
                        MessageBox.Show("Cannot open the generated Excel file, please make sure Microsoft Excel is installed.", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }
                }
                else
                {
                    MessageBox.Show("Cannot export Wireless link list to Excel file. Please examine" + Environment.NewLine +
                                    "ElvaRiaHomeManagerLog.txt for further details.", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.ToString());
                MessageBox.Show("The ElvaRia Wireless links could not be generated." + Environment.NewLine +
                                "Please contact ElvaRia Support.", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
            }
        }

        private void btnExportLinks_MouseEnter(object sender, System.EventArgs e)
        {
            try
            {
                StatusText = "Click Export Links to save the available Wireless links to an Excel workbook.";
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{9FFFD3C3-CEA3-4f0b-8EA4-3574B171933D}");
            }
        }

        /// <summary>
        /// Opens the product website in a browser. If launching fails, the address is shown in the
        /// status bar instead.
        /// </summary>
        private void pnlLogoPanel_Click(object sender, EventArgs e)
        {
            try
            {
                try
                {
                    Process.Start("IExplore.exe", m_strLocalWebsite);
                }
                catch
                {
                    StatusText = "Please visit " + m_strLocalWebsite + " for further information.";
                }
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{8E0D2BDD-FD55-4ed2-B354-1A563EAECB11}");
            }
        }

        private void pnlLogoPanel_MouseEnter(object sender, EventArgs e)
        {
            try
            {
                StatusText = "Please visit " + m_strLocalWebsite + " for further information.";
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{12328D78-020A-4a0c-80C8-4809A50EE0CD}");
            }
        }

        private void pnlLogoPanel_MouseLeave(object sender, EventArgs e)
        {
            try
            {
                StatusText = string.Empty;
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{BCD16E6A-3E1D-485a-86B9-4C74EDA84341}");
            }
        }

        #endregion

        #region GUI Events - License Web Form

        /// <summary>
        /// Closes the licence dialog either way. An invalid key triggers a warning first; a valid
        /// key is stored with SaveWirelessLicence after the dialog is told to close.
        /// </summary>
        private void wlsLicenseSubmit_ValidationChanged(object sender, ValidationChangedEventArgs e)
        {
            if (!e.ValidLicense)
            {
                MessageBox.Show("The Licence Key that you provided was invalid" + Environment.NewLine +
                                "or may have expired.", this.Text, MessageBoxButtons.OK, MessageBoxIcon.Warning);
                m_wlsLicenseSubmit.Close();
            }
            else
            {
                m_wlsLicenseSubmit.Close();
                SaveWirelessLicence(e.LicenseKey);
            }
        }

        /// <summary>
        /// Closes the main form when the dialog was cancelled or ended without a valid key. With a
        /// valid key the form stays open.
        /// </summary>
        private void wlsLicenseSubmit_Closed(object sender, EventArgs e)
        {
            if (m_wlsLicenseSubmit.Cancelled)
            {
                Close();
            }
            else if (!m_wlsLicenseSubmit.ValidLicense)
            {
                Close();
            }
        }

        #endregion

        #region GUI Events - Forms

        /// <summary>
        /// Runs the startup sequence. A service version check failure closes the form. Otherwise it
        /// sets log paths, adds the schedule and log controls, starts the progress watcher,
        /// snapshots the settings, and then checks the service, the links, the server address and
        /// the tooltips.
        /// </summary>
        private void CacheManager_Load(object sender, System.EventArgs e)
        {
            try
            {
                // Close inside Load ends the form before any child control is created, so later
                // handlers must not assume those controls exist.
                if (!checkHomeServiceVersion())
                {
                    Close();
                    return;
                }

                // The order matters: log paths before the controls that read them, and the log
                // viewer before the watcher, which writes progress into it.
                setupLogPaths();
                loadScheduleControl();
                loadLogViewerControl();
                setupProgressWatcher();

                // The snapshot is taken before checkService and checkServerAddress, which may
                // still change the settings afterwards.
                m_scsInitialSettings = new ScheduleSettings();
                m_scsInitialSettings.CopySettings(m_sccScheduleControl.Settings);

                checkService();
                checkWirelessLinksExist();
                checkServerAddress();
                InitializeTooltips();
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{FC5EED4B-6477-48fb-8A4C-75E6D88EA139}");
            }
        }

        /// <summary>
        /// Stops and releases the watcher as the form closes, so no change events reach a closing
        /// form.
        /// </summary>
        private void CacheManager_FormClosing(object sender, FormClosingEventArgs e)
        {
            DisposeProgressWatcher();
        }

        /// <summary>
        /// Decides whether the form may close. With no unsaved changes, or when the user answers
        /// No, it closes. When the user answers Yes, Apply runs and the form closes only if the
        /// snapshot now matches, which happens only when both saves succeeded.
        /// </summary>
        private void CacheManager_Closing(object sender, CancelEventArgs e)
        {
            // Cancelling first means that if anything below fails before deciding, the catch still
            // allows the close.
            e.Cancel = true;

            try
            {
                ScheduleSettings scsCurrentSettings = m_sccScheduleControl.Settings;
                DialogResult drOutcome = DialogResult.No;

                if (m_scsInitialSettings.HasDifferentSettings(scsCurrentSettings))
                {
                    drOutcome = MessageBox.Show("Would you like to save your current settings before closing?", this.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question);

                    if (drOutcome == DialogResult.Yes)
                    {
                        btnApply_Click(this, new EventArgs());
                    }
                }
                
                // if the initial dialog was no, close
                if (drOutcome == DialogResult.No)
                {
                    e.Cancel = false;
                }
                else
                {
                    // if there were changes and options were saved, close
                    if (drOutcome == DialogResult.Yes && !m_scsInitialSettings.HasDifferentSettings(scsCurrentSettings))
                    {
                        e.Cancel = false;
                    }
                }
            }
            catch (Exception ex)
            {
                Console.WriteLine(ex.Message);
                e.Cancel = false;
            }
        }

        #endregion
        
        /// <summary>
        /// Asks for confirmation, with No as the default button, and then has CachedFileController
        /// delete unused cache files. The freed size is reported in megabytes. A null result shows
        /// no message, and an empty list reports that nothing was removed.
        /// </summary>
        private void btnCleanCachedData_Click(object sender, EventArgs e)
        {
            string messageBoxText = null;
            long recordedFileSize = 0;

            List<CacheCleanResult> cleanedData = null;
           
            try
            {
                DialogResult dialogResult = MessageBox.Show("Do you want to remove all unused ElvaRia Wireless files from your ElvaRia Library Server?", this.Text, MessageBoxButtons.YesNo, MessageBoxIcon.Question, MessageBoxDefaultButton.Button2);

                if (dialogResult == DialogResult.Yes)
                {
                    using (CachedFileController cachedFileController = new CachedFileController())
                    {
                        cleanedData = cachedFileController.CleanUpCachedFiles();
                    }

                    if (null != cleanedData)
                    {
                        if (cleanedData.Count > 0)
                        {
                            foreach (CacheCleanResult ccrSingle in cleanedData)
                            {
                                try
                                {
                                    // TotalFileSize is summed as a long. A failure on one entry is
                                    // logged and the others are still counted.
                                    recordedFileSize = recordedFileSize + ccrSingle.TotalFileSize;
                                }
                                catch (ThreadAbortException ex)
                                {
                                    throw ex;
                                }
                                catch (Exception ex)
                                {
                                    ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{7A94A111-0B31-494e-8A08-651845762665}");
                                }
                            }

                            // Bytes become megabytes by dividing by 1024 twice and rounding to 2
                            // decimals: 1,572,864 bytes gives 1.5 MB.
                            messageBoxText = string.Format("{0} MB space has been freed up.", Math.Round((double)recordedFileSize / 1024 / 1024, 2));
                        }
                        else
                        {
                            messageBoxText = "Cached data is clean. No files were removed.";
                        }
                        MessageBox.Show(messageBoxText, this.Text, MessageBoxButtons.OK, MessageBoxIcon.Information);
                    }
                }
            }
            catch (ThreadAbortException ex)
            {
                // ThreadAbortException is rethrown so it is not swallowed by the general catch
                // below.
                throw ex;
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{21ED3D9D-5C68-462e-8F42-0F24A719B4AA}");
            }
        }

        private void btnCleanCachedData_MouseHover(object sender, EventArgs e)
        {
            try
            {
                StatusText = "Remove any unused ElvaRia Wireless files.";
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{227749FB-A049-4ba7-8485-0ECF4595CA24}");
            }
        }

        /// <summary>
        /// The hint that the service keeps running is shown only for schedules other than NeverRun.
        /// </summary>
        private void btnExit_MouseHover(object sender,EventArgs e)
        {
            ScheduleSettings scsCurrentSettings = m_sccScheduleControl.Settings;

            if (scsCurrentSettings.Schedule == ConversionSchedule.NeverRun)
            {
                return;
            }

            try
            {
                StatusText = "Depending on the current schedule, ElvaRia Wireless will continue to run even after being closed.";
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{EC6166AF-AEEF-43bd-A548-32D0530465E3}");
            }
        }

        /// <summary>
        /// Close raises the Closing handler, so the save prompt also applies to this button. The
        /// button is the form's CancelButton, so Escape triggers it as well.
        /// </summary>
        private void btnExit_Click(object sender, EventArgs e)
        {
            try
            {
                Close();
            }
            catch
            { }
        }

        /// <summary>
        /// Routes UI-thread exceptions to HandleThreadException and other unhandled exceptions to
        /// HandleUnhandledException. SetUnhandledExceptionMode has to be called before the first
        /// window is created, or it throws.
        /// </summary>
        private static void AssignUnhandledExceptionHandler()
        {
            Application.ThreadException += new ThreadExceptionEventHandler(HandleThreadException);
            Application.SetUnhandledExceptionMode(UnhandledExceptionMode.CatchException);
            AppDomain.CurrentDomain.UnhandledException += new UnhandledExceptionEventHandler(HandleUnhandledException);
        }

        /// <summary>
        /// Logs the exception together with the sender and the event arguments. If that logging
        /// fails, the secondary error is logged on its own.
        /// </summary>
        private static void HandleThreadException(object sender, ThreadExceptionEventArgs e)
        {
            try
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(e.Exception, string.Format("Sender: {0}; Details: {1}", sender.ToString(), e.ToString()), "{C3879D27-AEBF-45ae-8A3D-94F4526A71A0}");
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{AC28E699-BC3E-4153-89CE-88481ED065F8}");
            }
        }

        /// <summary>
        /// Logs an exception that no handler caught. ExceptionObject need not be an Exception, and
        /// in that case null is logged with the sender and details text.
        /// </summary>
        private static void HandleUnhandledException(object sender, UnhandledExceptionEventArgs e)
        {
            Exception except = null;

            try
            {
                if ((e.ExceptionObject != null) && (typeof(Exception).IsAssignableFrom(e.ExceptionObject.GetType())))
                {
                    except = (Exception)e.ExceptionObject;
                }

                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(except, string.Format("Sender: {0}; Details: {1}", sender.ToString(), e.ToString()), "{4604899F-9270-41df-94F9-406F88ED46DD}");
            }
            catch (Exception ex)
            {
                ElvaRiaPackageUtil.Log.LoggerManager<CvLogger>.RecordMessage(ex, null, "{E233503C-132E-4e57-A831-114FD1DCB387}");
            }
        }

	}

}
