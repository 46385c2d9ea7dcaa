/*
 * Runs a three-stage upload as a fixed chain: a data sync, then a library touch, then a content
 * sync, each started by the previous controller's ProcedureFinished event. Each controller
 * receives the control itself as its constructor argument, and the control implements
 * IProgressDisplayer over its progress bar and message label. Load builds the controllers and
 * starts the first stage at once. Each stage's abort handler logs the failure, shows an error
 * unless the stop was a cancellation, and reveals a Re-sync button that resumes from the first
 * stage whose Result is unsuccessful. Losing the network aborts whichever controllers are running.
 */
#region Using Directives

using System;
using System.ComponentModel;
using System.Windows.Forms;

using ElvaRia.Upload.Components;
using ElvaRia.Upload.Forms.Controller;
using ElvaRia.Upload.Forms.Interface;
using ElvaRiaPackageUtil;
using ElvaRiaPackageUtil.Log;

using System.Net.NetworkInformation;

#endregion

namespace ElvaRia.Upload.Forms.UI.Option_Panels
{
	// CtrlStructureSync
	//
	// This user control provides the UI panel for synchronising category structure.
	//
	// Written 		: 14/11/2008 (Wednesday)
	// Last Modified	: 26/11/2008 (Wednesday)


	internal class CtrlStructureSync : CtrlOptionPanel, ITransitStatusDisplayer, IProgressDisplayer
	{
        #region Attribute

        /// <summary>
        /// These three fields stay null until SetupControllers runs from Load. Stop, Sync, the
        /// network handler and Dispose all dereference them.
        /// </summary>
        private DataSyncController _hdlCtrlDataSync = null;
		private LibraryTouchController _hdlCtrlLibraryTouch = null;
		private ElvaRiaContentSyncController _hdlCtrlElvaRiaContentSync = null;

		#endregion


		#region Implementation of INetSyncProgress

		// Progress
		//
		// Specify the progress of synchronisation.
		//
		// Written 			: 17/11/2008 (Monday)
		// Last Modified	: 18/11/2008 (Tuesday)

		public double Progress
		{
			get
			{
				// The bar's integer value is widened to double, so the getter returns whole
				// numbers only.
				return prgProgress.Value;
			}
			set
			{
				// The cast truncates toward zero, so 42.9 becomes 42 and -0.5 becomes 0.
				int percentage = (int)value;
				// Out-of-range values are clamped rather than rejected. With the bar's default
				// range of 0 to 100, 150 becomes 100 and -3 becomes 0.
				percentage = percentage <= prgProgress.Maximum &
					percentage >= prgProgress.Minimum ? percentage : (percentage > prgProgress.Maximum ?
					prgProgress.Maximum : prgProgress.Minimum);

				CvUiUtil.UpdateControlValue(prgProgress, percentage);
			}
		}


		// Message
		//
		// Specify the message about synchronisation status.
		//
		// Written 			: 17/11/2008 (Monday)
		// Last Modified	: 18/11/2008 (Tuesday)

		public string Message
		{
			get
			{
				// Returns whatever text the label holds, including the designer's initial prompt
				// if nothing has set it yet.
				return lblMessage.Text;
			}
			set
			{
				CvUiUtil.UpdateControlText(lblMessage, value);
			}
		}

		#endregion

		#region Implementation of ITransitStatusDisplayer

		// Status
		//
		// Indicate the process status of this control.
		//
		// Written 			: 17/11/2008 (Monday)
		// Last Modified	: 26/11/2008 (Wednesday)

		public Models.TransitStatus Status
		{
			get
			{
				// Always reports Normal, because the setter below discards every value assigned.
				return Models.TransitStatus.Normal;
			}
			set
			{
				// does nothing
			}
		}

		#endregion

		#region Constructor & Disposal

		// CtrlStructureSync
		//
		// Constructor of CtrlStructureSync.
		//
		// Written 			: 14/11/2008 (Wednesday)
		// Last Modified	: 14/11/2008 (Wednesday)

		public CtrlStructureSync() : this(null)
		{ }

		/// <summary>
		/// The parameterless constructor above passes a null parentProvider straight to the base
		/// class through this constructor.
		/// </summary>
		public CtrlStructureSync(IServiceProvider parentProvider) : base(parentProvider)
		{
			// Required by Designer
			InitializeComponent();

            // Registers this control under ITransitStatusDisplayer in the base class's services,
            // so that service reports Normal every time it is read.
            services.AddService(typeof(ITransitStatusDisplayer), this);
		}

		
		// SetupControllers
		//
		// Create an instance of each required controller for syncing to keep up with the database.
		//
		// Written 			: 19/11/2008 (Wednesday)
		// Last Modified	: 26/11/2008 (Wednesday)

		private void SetupControllers()
		{
			// Each controller gets this control and the RecordInfo value current when Load runs.
			// Reassigning this.RecordInfo later does not reach the controllers.
			_hdlCtrlDataSync = new DataSyncController(this)
			{
				RecordInfo = this.RecordInfo
			};
			// When this controller finishes, the touch stage starts. When it aborts, the error is
			// shown along with the Re-sync button.
			_hdlCtrlDataSync.ProcedureAborted +=
				new EventHandler(hdlCtrlDataSync_ProcedureAborted);
			_hdlCtrlDataSync.ProcedureFinished +=
				new EventHandler(hdlCtrlDataSync_ProcedureFinished);
			_hdlCtrlDataSync.ProcedureStarted +=
				new EventHandler(hdlCtrlDataSync_ProcedureStarted);

			// The touch controller is wired the same way, and finishing it starts the content
			// sync.
			_hdlCtrlLibraryTouch = new LibraryTouchController(this)
			{
				RecordInfo = this.RecordInfo
			};
			_hdlCtrlLibraryTouch.ProcedureAborted +=
				new EventHandler(hdlCtrlLibraryTouch_ProcedureAborted);
			_hdlCtrlLibraryTouch.ProcedureFinished +=
				new EventHandler(hdlCtrlLibraryTouch_ProcedureFinished);
			_hdlCtrlLibraryTouch.ProcedureStarted +=
				new EventHandler(hdlCtrlLibraryTouch_ProcedureStarted);

            // Only the content sync controller also gets a ProcedureAborting handler, which can
            // ask the user a question and set e.Cancelled.
            _hdlCtrlElvaRiaContentSync = new ElvaRiaContentSyncController(this) 
            {
                RecordInfo = this.RecordInfo
            };
            _hdlCtrlElvaRiaContentSync.ProcedureStarted += 
                new EventHandler(hdlCtrlElvaRiaContentSync_ProcedureStarted);
            _hdlCtrlElvaRiaContentSync.ProcedureAborting += 
                new EventHandler<ProcedureAbortingEventArgs>(hdlCtrlElvaRiaContentSync_ProcedureAborting);
            _hdlCtrlElvaRiaContentSync.ProcedureAborted += 
                new EventHandler(hdlCtrlElvaRiaContentSync_ProcedureAborted);
            _hdlCtrlElvaRiaContentSync.ProcedureFinished += 
                new EventHandler(hdlCtrlElvaRiaContentSync_ProcedureFinished);
		}

		#endregion


		#region Event Handler

		// CtrlStructureSync_Load
		//
		// Handler of Load event of CtrlStructureSync.
		//
		// Written 			: 17/11/2008 (Monday)
		// Last Modified 	: 27/11/2008 (Thursday)

		private void CtrlStructureSync_Load(object sender, System.EventArgs e)
		{
			// Stop starts hidden and nothing in this control shows it again. Sync is both hidden
			// and disabled until a stage aborts.
			this.btnStop.Visible = false;
			this.btnSync.Enabled = false;
			this.btnSync.Visible = false;
			// This must run before the network subscription and StartSync, since both of them use
			// the controller fields.
			SetupControllers();

            // NetworkChange is static, so this subscription keeps the control referenced until
            // Dispose removes it.
            System.Net.NetworkInformation.NetworkChange.NetworkAvailabilityChanged +=
                NetworkChange_NetworkAvailabilityChanged;

            // The first stage starts as soon as the control loads, without waiting for a click.
            StartSync();
		}

		#region Control Event Handling

		// btnStop_Click
		//
		// Handler of btnStop_Click event of CtrlStructureSync.
		//
		// Written 			: 17/11/2008 (Monday)
		// Last Modified	: 26/11/2008 (Wednesday)

		private void btnStop_Click(object sender, System.EventArgs e)
		{
            // Aborts all three controllers without checking which one is running, unlike the
            // network handler.
            _hdlCtrlDataSync.Abort();
			_hdlCtrlLibraryTouch.Abort();
            _hdlCtrlElvaRiaContentSync.Abort();
		}


		// btnSync_Click
		//
		// Handler of btnSync_Click event of CtrlStructureSync.
		//
		// Written 			: 18/11/2008 (Tuesday)
		// Last Modified	: 26/11/2008 (Wednesday)

		private void btnSync_Click(object sender, System.EventArgs e)
		{
            // Check which of the controllers has not finished successfully.
            // Start sync from that controller
            if (!_hdlCtrlDataSync.Result.Successful)
            {
                // Resumes from the first controller whose last Result was unsuccessful. After a
                // failed touch, for example, only the touch and then the content sync run again,
                // not the data sync.
                StartSync();
            }
            else if (!_hdlCtrlLibraryTouch.Result.Successful)
            {
                StartTouch();
            }
            else if (!_hdlCtrlElvaRiaContentSync.Result.Successful)
            {
                StartElvaRiaContentSync();
            }
            else
            {
                // When all three stages succeeded, a click runs the whole chain again from the
                // data sync.
                StartSync();
            }
		}


		// btnClose_Click
		//
		// Handler of btnClose_Click event of CtrlStructureSync.
		//
		// Written 			: 18/11/2008 (Tuesday)
		// Last Modified 	: 25/11/2008 (Tuesday)

		private void btnClose_Click(object sender, System.EventArgs e)
		{
			// Only a Form that is the direct parent is closed, so inside any other container the
			// click does nothing. This handler calls no Abort, whatever caption the button shows.
			if (this.Parent is Form)
			{
				((Form)this.Parent).Close();
			}
		}

        #endregion

        #region Network Status

        /// <summary>
        /// The handler acts only when the network is lost. The second pass, posted with the same
        /// arguments, does the work on the UI thread.
        /// </summary>
        void NetworkChange_NetworkAvailabilityChanged(object sender, 
            NetworkAvailabilityEventArgs e)
        {
            // if the network is available we don't need to do anything
            if (e.IsAvailable) return;

            // The event is raised on a worker thread; continue on the UI thread.
            if (this.InvokeRequired)
            {
                this.BeginInvoke(new Action(() => NetworkChange_NetworkAvailabilityChanged(sender, e)));
                // Returning here keeps the worker-thread pass from touching the controllers or
                // showing a dialog.
                return;
            }

            // Check to see if a controller was executing, and abort it
            if (_hdlCtrlDataSync.Running) _hdlCtrlDataSync.Abort();
            // Only controllers reporting Running are aborted, so a finished or never-started stage
            // is left alone.
            if (_hdlCtrlLibraryTouch.Running) _hdlCtrlLibraryTouch.Abort();
            // The warning below is shown even when no controller was running, for example after a
            // disconnect once the chain has completed.
            if (_hdlCtrlElvaRiaContentSync.Running) _hdlCtrlElvaRiaContentSync.Abort();

            //ShowMessageBox can't be used because it is based on commands for which the "Abort" handlers have already been executed
            System.Windows.Forms.MessageBox.Show(
                this,
                "The application has detected that the network is disconnected and the sync process failed."
                + Environment.NewLine +
                "Please make sure the Internet connectivity is available and then try again.",
                instanceName,
                MessageBoxButtons.OK,
                MessageBoxIcon.Warning);
        }
		#endregion

		#region Control CvEPGManager Procedures
		#region Data Sync

		// StartSync
		//
		// Start syncing assets and folders information to ElvaRia Online.
		//
		// Written 		: 19/11/2008 (Wednesday)
		// Last Modified 	: 27/11/2008 (Thursday)

		private void StartSync()
		{
            // Sync is disabled, not hidden, while the data sync runs. StartTouch and
            // StartElvaRiaContentSync hide it instead.
            CvUiUtil.UpdateControlEnableStatus(btnSync, false);
            // Every stage's Start is called with null.
            _hdlCtrlDataSync.Start(null);
		}


		// hdlCtrlDataSync_ProcedureAborted
		//
		// Alert user that the data sync has been aborted, leaving the library in a state of INCONSISTANCY.
		//
		// Written 		: 19/11/2008 (Wednesday)
		// Last Modified 	: 28/11/2008 (Friday)

		private void hdlCtrlDataSync_ProcedureAborted(object sender, System.EventArgs e)
		{
			string strMessage = null;

			// Event args that are not CvEventArgs return here, which leaves the buttons in their
			// running state with no Re-sync offered.
			CvEventArgs objEventArgs = e as CvEventArgs; 
			if(objEventArgs == null)
				return;

            if (objEventArgs.Exception != null)
            {
                // Every exception is logged, including cancellations that get no message box.
                CvLogger.RecordMessage(
                    objEventArgs.Exception, 
                    "Failed to sync the changes of synced content to Online.",
                    "{B1C2FC3E-68B5-4940-B8BD-CA9B06369075}");

                // ThreadAbortException and OperationCanceledException count as deliberate stops.
                // strMessage stays null, so no dialog appears, but the buttons are still reset
                // below.
                if (!(objEventArgs.Exception is System.Threading.ThreadAbortException) &&
                    !(objEventArgs.Exception is OperationCanceledException))
                {
                    // A WebException at the top level or one level down selects the connectivity
                    // text. A WebException nested deeper falls through to the generic text.
                    if (objEventArgs.Exception is System.Net.WebException || 
                        objEventArgs.Exception.InnerException is System.Net.WebException)
                    {
                        // The text is the prefix, a blank line and the exception's Message,
                        // followed by two more paragraphs, each after a blank line.
                        strMessage = "No Internet access." +
                            String.Format("{0}{1}Error: {2}", 
                            Environment.NewLine,
                            Environment.NewLine,
                            objEventArgs.Exception.Message) +
                            String.Format("{0}{1}Please check your Internet connection and proxy setting if proxy is in use, and then try again.",
                            Environment.NewLine,
                            Environment.NewLine) +
                            String.Format("{0}{1}If problem persists, please contact ElvaRia technical support.",
                            Environment.NewLine,
                            Environment.NewLine);
                    }
                    else
                    {
                        strMessage = "Failed to sync the changes of synced content to Online." +
                            String.Format("{0}{1}Error: {2}", 
                            Environment.NewLine,
                            Environment.NewLine,
                            objEventArgs.Exception.Message);
                    }
                }
            }
            else
            {
                // With no exception the failure is only logged. strMessage stays null, so no
                // dialog is shown.
                CvLogger.RecordMessage(
                    null,
                    "Failed to sync the changes of synced content to Online with unspecified error.",
                    "{AD0D1E6F-648A-4586-AD66-DE72E55C6271}");
            }

            if (!string.IsNullOrEmpty(strMessage))
            {
                CvUiUtil.ShowMessageBox(
                    MessageBoxButtons.OK,
                    MessageBoxDefaultButton.Button1,
                    instanceName,
                    MessageBoxIcon.Error,
                    this,
                    strMessage);
            }

            // This runs for every CvEventArgs abort, with or without a dialog, so the Re-sync
            // button always appears afterwards.
            CvUiUtil.UpdateControlText(btnSync, "Re-sync");
            CvUiUtil.UpdateControlText(btnClose, "Close");
            CvUiUtil.UpdateControlVisibleStatus(btnSync, true);
            CvUiUtil.UpdateControlEnableStatus(btnSync, true);
        }


		// hdlCtrlDataSync_ProcedureFinished
		//
		// Start touching the library to ElvaRia Online.
		//
		// Written 			: 19/11/2008 (Wednesday)
		// Last Modified 	: 26/11/2008 (Wednesday)

		private void hdlCtrlDataSync_ProcedureFinished(object sender, System.EventArgs e)
		{
			// Data sync finished, start touching the library.
			StartTouch();
		}


		// hdlCtrlDataSync_ProcedureStarted
		//
		// Update the procedure status to start the procedure.
		//
		// Written 			: 19/11/2008 (Wednesday)
		// Last Modified 	: 19/11/2008 (Wednesday)

		private void hdlCtrlDataSync_ProcedureStarted(object sender, System.EventArgs e)
		{
			// Only the caption changes. btnClose_Click still just closes the parent form.
			CvUiUtil.UpdateControlText(this.btnClose, "Cancel");
		}

		#endregion

		#region Touch Library

		// StartTouch
		//
		// Start touching the library.
		//
		// Written 			: 19/11/2008 (Wednesday)
		// Last Modified 	: 26/11/2008 (Wednesday)

		private void StartTouch()
		{
            // Sync is hidden rather than disabled, so a run started from the button removes it
            // from view until the stage ends.
            CvUiUtil.UpdateControlVisibleStatus(btnSync, false);
            _hdlCtrlLibraryTouch.Start(null);
		}


		// hdlCtrlLibraryTouch_ProcedureAborted
		//
		// Alert user that the library touch has been aborted.
		//
		// Written 			: 19/11/2008 (Wednesday)
		// Last Modified 	: 28/11/2008 (Friday)

		private void hdlCtrlLibraryTouch_ProcedureAborted(object sender, System.EventArgs e)
		{
			string strMessage = null;

			// The handling matches the data sync abort, with category-structure wording. A
			// cancellation is logged but not shown.
			CvEventArgs objEventArgs = e as CvEventArgs; 
			if(objEventArgs == null)
				return;

            if (objEventArgs.Exception != null)
            {
                CvLogger.RecordMessage(
                    objEventArgs.Exception, 
                    "Failed to sync category structure.",
                    "{B1C2FC3E-68B5-4940-B8BD-CA9B06369075}");

                if (!(objEventArgs.Exception is System.Threading.ThreadAbortException) &&
                    !(objEventArgs.Exception is OperationCanceledException))
                {
                    // A WebException at the top level or one level down gets the connectivity
                    // message, as in the other two handlers.
                    if (objEventArgs.Exception is System.Net.WebException || 
                        objEventArgs.Exception.InnerException is System.Net.WebException)
                    {

                        strMessage = "No Internet access." +
                            String.Format("{0}{1}Error: {2}",
                            Environment.NewLine,
                            Environment.NewLine,
                            objEventArgs.Exception.Message) +
                            String.Format("{0}{1}Please check your Internet connection and proxy setting if proxy is in use, and then try again.",
                            Environment.NewLine, Environment.NewLine) +
                            String.Format("{0}{1}If problem persists, please contact ElvaRia technical support.",
                            Environment.NewLine, Environment.NewLine);
                    }
                    else
                    {
                        strMessage = "Failed to synchronise category structure to Online." +
                            String.Format("{0}{1}Error: {2}",
                            Environment.NewLine, Environment.NewLine,
                            objEventArgs.Exception.Message);
                    }
                }
            }
            else
            {
                CvLogger.RecordMessage(
                    null,
                    "Failed to sync category structure with unspecified error.",
                    "{36FBB9BD-34CE-4556-8F3A-1835F6440E45}");
               
            }

            // Whitespace-only text also counts as no message here, while the data sync handler
            // checks with IsNullOrEmpty.
            if (!string.IsNullOrWhiteSpace(strMessage))
            {
                CvUiUtil.ShowMessageBox(
                    MessageBoxButtons.OK,
                    MessageBoxDefaultButton.Button1,
                    instanceName,
                    MessageBoxIcon.Error,
                    this,
                    strMessage);
            }

            // Once the data sync has succeeded, a click on Re-sync resumes at this stage, because
            // btnSync_Click skips successful stages.
            CvUiUtil.UpdateControlText(btnSync, "Re-sync");
            CvUiUtil.UpdateControlText(btnClose, "Close");

            CvUiUtil.UpdateControlVisibleStatus(btnSync, true);
            CvUiUtil.UpdateControlEnableStatus(btnSync, true);
        }


		// hdlCtrlLibraryTouch_ProcedureFinished
		//
		// Update pending changes and elvaria content link to library.
		//
		// Written 			: 19/11/2008 (Wednesday)
		// Last Modified 	: 26/11/2008 (Wednesday)

		private void hdlCtrlLibraryTouch_ProcedureFinished(object sender, System.EventArgs e)
		{
            // Sync process was a success and will now try to generate the Online links.
            StartElvaRiaContentSync(); 
		}


		// hdlCtrlLibraryTouch_ProcedureStarted
		//
		// Update the procedure status to start the procedure.
		//
		// Written 			: 19/11/2008 (Wednesday)
		// Last Modified 	: 19/11/2008 (Wednesday)

		private void hdlCtrlLibraryTouch_ProcedureStarted(object sender, System.EventArgs e)
		{
			CvUiUtil.UpdateControlText(btnClose, "Cancel");
		}

		#endregion

        #region Handling StartingGenerateElvaRiaOnlineLinkEvent
        /// <summary>
        /// The third stage starts here, either when the touch finishes or from btnSync_Click when
        /// only this stage is unsuccessful.
        /// </summary>
        private void StartElvaRiaContentSync()
        {
            CvUiUtil.UpdateControlVisibleStatus(btnSync, false);
            _hdlCtrlElvaRiaContentSync.Start(null);
        }

        private void hdlCtrlElvaRiaContentSync_ProcedureStarted(object sender, EventArgs e)
        {
            CvUiUtil.UpdateControlText(btnClose, "Cancel");
        }

        private void hdlCtrlElvaRiaContentSync_ProcedureAborting(
            object sender, 
            ProcedureAbortingEventArgs e)
        {
            // A null or empty message leaves e.Cancelled as it was, and no question is asked.
            if (e != null && !string.IsNullOrEmpty(e.Message))
            {
                // No is the default button, so pressing Enter answers No.
                DialogResult res = CvUiUtil.ShowMessageBox(
                    MessageBoxButtons.YesNo,
                    MessageBoxDefaultButton.Button2,
                    instanceName,
                    MessageBoxIcon.Question,
                    this,
                    e.Message);

                // Answering No sets Cancelled to true, and Yes sets it to false.
                e.Cancelled = (res == DialogResult.No);
            }        
        }

        private void hdlCtrlElvaRiaContentSync_ProcedureAborted(object sender, EventArgs e)
        {
            string strMessage = null;

            // This follows the same pattern as the other two abort handlers, with its own log and
            // dialog text.
            CvEventArgs objEventArgs = e as CvEventArgs;
            if (objEventArgs == null)
                return;

            if (objEventArgs.Exception != null)
            {
                CvLogger.RecordMessage(
                    objEventArgs.Exception,
                    "Failed to generate Online links for ElvaRia content.",
                    "{8FD2B143-811E-4154-8D2A-C4078A878F6E}");

                if (!(objEventArgs.Exception is System.Threading.ThreadAbortException) &&
                    !(objEventArgs.Exception is OperationCanceledException))
                {
                    if (objEventArgs.Exception is System.Net.WebException ||
                        objEventArgs.Exception.InnerException is System.Net.WebException)
                    {

                        strMessage = "No Internet access." +
                            String.Format("{0}{1}Error: {2}",
                            Environment.NewLine,
                            Environment.NewLine,
                            objEventArgs.Exception.Message) +
                            String.Format("{0}{1}Please check your Internet connection and proxy setting if proxy is in use, and then try again.",
                            Environment.NewLine, Environment.NewLine) +
                            String.Format("{0}{1}If problem persists, please contact ElvaRia technical support.",
                            Environment.NewLine, Environment.NewLine);
                    }
                    else
                    {
                        strMessage = "Failed to generate Online links for ElvaRia content." +
                            String.Format("{0}{1}Error: {2}",
                            Environment.NewLine, Environment.NewLine,
                            objEventArgs.Exception.Message);
                    }
                }
            }
            else
            {
                CvLogger.RecordMessage(
                    null,
                    "Failed to generate Online link for ElvaRia content with unspecified error.",
                    "{C62757D3-CE37-4159-A28C-7CA21DBCC076}");

            }

            if (!string.IsNullOrWhiteSpace(strMessage))
            {
                CvUiUtil.ShowMessageBox(
                    MessageBoxButtons.OK,
                    MessageBoxDefaultButton.Button1,
                    instanceName,
                    MessageBoxIcon.Error,
                    this,
                    strMessage);
            }

            // After this stage aborts, Re-sync resumes here, provided the two earlier stages
            // report success.
            CvUiUtil.UpdateControlText(btnSync, "Re-sync");
            CvUiUtil.UpdateControlText(btnClose, "Close");

            CvUiUtil.UpdateControlVisibleStatus(btnSync, true);
            CvUiUtil.UpdateControlEnableStatus(btnSync, true);
        }
       
        /// <summary>
        /// The last stage has succeeded: Close reads Done, and Sync is hidden but left enabled with
        /// the Re-sync caption.
        /// </summary>
        private void hdlCtrlElvaRiaContentSync_ProcedureFinished(object sender, EventArgs e)
        {
            CvUiUtil.UpdateControlText(btnSync, "Re-sync");
            CvUiUtil.UpdateControlText(btnClose, "Done");
            CvUiUtil.UpdateControlVisibleStatus(btnSync, false);
            CvUiUtil.UpdateControlEnableStatus(btnSync, true);     
        }

        #endregion

        #endregion

        #endregion

        #region Clean up

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            // Removing the handler from the static event keeps a later network change from
            // reaching a disposed control.
            System.Net.NetworkInformation.NetworkChange.NetworkAvailabilityChanged -=
                NetworkChange_NetworkAvailabilityChanged;
            // If Load never ran, the fields are still null and the first Dispose call throws. The
            // empty catch swallows that exception and skips the remaining controllers, so
            // base.Dispose still runs.
            try
            {
                _hdlCtrlElvaRiaContentSync.Dispose();
                _hdlCtrlDataSync.Dispose();
                _hdlCtrlLibraryTouch.Dispose();
            }
            catch { }
            base.Dispose(disposing);
        }

        #endregion

        #region Windows Form Designer generated code

        /// <summary>
        /// lblMessage and prgProgress are what the Message and Progress properties read and write.
        /// </summary>
        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Label lblMessage;
        private System.Windows.Forms.Button btnClose;
        private System.Windows.Forms.Button btnSync;
        private System.Windows.Forms.ProgressBar prgProgress;
        private System.Windows.Forms.Button btnStop;

        // InitializeComponent
        //
        // Initialise the control and reset the style.
        //
        // Written 			: 14/11/2008 (Wednesday)
        // Last Modified 	: 18/11/2008 (Tuesday)
        private void InitializeComponent()
		{
			this.components = new System.ComponentModel.Container();
			this.lblMessage = new System.Windows.Forms.Label();
			this.prgProgress = new System.Windows.Forms.ProgressBar();
			this.btnSync = new System.Windows.Forms.Button();
			this.btnClose = new System.Windows.Forms.Button();
			this.btnStop = new System.Windows.Forms.Button();
			this.grbOption.SuspendLayout();
			this.SuspendLayout();
			// 
			// grbOption
			// 
			this.grbOption.Controls.Add(this.btnStop);
			this.grbOption.Controls.Add(this.btnClose);
			this.grbOption.Controls.Add(this.btnSync);
			this.grbOption.Controls.Add(this.prgProgress);
			this.grbOption.Controls.Add(this.lblMessage);
			this.grbOption.Size = new System.Drawing.Size(512, 189);
			// 
			// lblMessage
			// 
			this.lblMessage.Location = new System.Drawing.Point(3, 45);
			this.lblMessage.Name = "lblMessage";
			this.lblMessage.Size = new System.Drawing.Size(506, 13);
			this.lblMessage.TabIndex = 0;
			this.lblMessage.Text = "Ready to send database changes to ElvaRia Online. This will take a few minutes" +
				".";
			// 
			// prgProgress
			// 
			this.prgProgress.Location = new System.Drawing.Point(3, 61);
			this.prgProgress.Name = "prgProgress";
			this.prgProgress.Size = new System.Drawing.Size(506, 23);
			this.prgProgress.TabIndex = 1;
			// 
			// btnSync
			// 
			this.btnSync.Location = new System.Drawing.Point(353, 166);
			this.btnSync.Name = "btnSync";
			this.btnSync.Size = new System.Drawing.Size(75, 23);
			this.btnSync.TabIndex = 2;
			this.btnSync.Text = "Sync";
			this.btnSync.UseVisualStyleBackColor = true;
			this.btnSync.Click += new System.EventHandler(this.btnSync_Click);
			// 
			// btnClose
			// 
			this.btnClose.Location = new System.Drawing.Point(434, 166);
			this.btnClose.Name = "btnClose";
			this.btnClose.Size = new System.Drawing.Size(75, 23);
			this.btnClose.TabIndex = 3;
			this.btnClose.Text = "Cancel";
			this.btnClose.UseVisualStyleBackColor = true;
			this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
			// 
			// btnStop
			// 
			this.btnStop.Location = new System.Drawing.Point(272, 166);
			this.btnStop.Name = "btnStop";
			this.btnStop.Size = new System.Drawing.Size(75, 23);
			this.btnStop.TabIndex = 4;
			this.btnStop.Text = "Stop";
			this.btnStop.UseVisualStyleBackColor = true;
			this.btnStop.Click += new System.EventHandler(this.btnStop_Click);
			// 
			// CtrlStructureSync
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
			this.Name = "CtrlStructureSync";
			this.Size = new System.Drawing.Size(518, 230);
			this.Load += new System.EventHandler(this.CtrlStructureSync_Load);
			this.grbOption.ResumeLayout(false);
			this.ResumeLayout(false);

		}

		#endregion

	}
}
