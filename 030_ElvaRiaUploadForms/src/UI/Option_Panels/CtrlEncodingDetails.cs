/*
 * Shows the details of a record whose video was encoded to WMV and, if any chapter's backup file
 * is still on disk, offers to restore the original files. On Load it builds a RestoreController
 * for the current RecordInfo, fills the detail panel and reveals the restore controls only when a
 * backup exists. The controller's started, aborted and finished events drive the status text, the
 * progress bar and the error dialog, while the progress bar and label also serve as the registered
 * ITransitStatusDisplayer.
 */
namespace ElvaRia.Upload.Forms.UI.Option_Panels
{
    using System;
    using System.ComponentModel;
    using System.IO;
    using System.Windows.Forms;
    using ElvaRia.Upload.Components;
    using ElvaRia.Upload.Forms.Controller;
    using ElvaRia.Upload.Forms.Interface;
    using ElvaRia.Upload.Forms.Models;
    using ElvaRiaPackageUtil;

    internal class CtrlEncodingDetails : CtrlOptionPanel, ITransitStatusDisplayer
    {
        /// <summary>
        /// Created in Load rather than in the constructor, so it stays null if the control is
        /// disposed before loading.
        /// </summary>
        private RestoreController hdlCtrlRestore = null;

        public CtrlEncodingDetails()
            : this(null)
        {

        }

        /// <summary>
        /// The base constructor runs first and creates both the service container and grbOption,
        /// which this InitializeComponent fills, so neither step can move ahead of it.
        /// </summary>
        public CtrlEncodingDetails(IServiceProvider parentProvider)
            : base(parentProvider)
        {
            InitializeComponent();

            // Add transit service into service container.
            this.services.AddService(typeof(ITransitStatusDisplayer), this);
        }

        #region ITransitStatusDisplayer Members

        #region IProgressDisplayer Members

        /// <summary>
        /// Reads the bar's integer value back as a double; the setter truncates, so 42.9 is stored
        /// and later read as 42.
        /// </summary>
        public double Progress
        {
            get
            {
                return this.prgProgress.Value;
            }
            set
            {
                CvUiUtil.UpdateControlValue(this.prgProgress, (int)value);
            }
        }

        public string Message
        {
            get
            {
                return this.lblProgress.Text;
            }
            set
            {
                CvUiUtil.UpdateControlText(this.lblProgress, value);
            }
        }
        #endregion

        /// <summary>
        /// Always reports Normal and ignores any assigned value.
        /// </summary>
        public TransitStatus Status
        {
            get
            {
                return TransitStatus.Normal;
            }
            set
            {

            }
        }

        #endregion

        /// <summary>
        /// Copies the RecordInfo reference as it stands at Load time, so RecordInfo must be
        /// assigned before the control loads; a later assignment is not passed on to the controller
        /// by this code.
        /// </summary>
        private void SetupRestoreController()
        {
            this.hdlCtrlRestore = new RestoreController(this);
            this.hdlCtrlRestore.RecordInfo = this.RecordInfo;

            this.hdlCtrlRestore.ProcedureStarted += new EventHandler(hdlCtrlRestore_ProcedureStarted);
            this.hdlCtrlRestore.ProcedureAborted += new EventHandler(hdlCtrlRestore_ProcedureAborted);
            this.hdlCtrlRestore.ProcedureFinished += new EventHandler(hdlCtrlRestore_ProcedureFinished);
        }


        #region Events Handle Method
        /// <summary>
        /// RecordInfo must be non-null here because IsBackupAvailable dereferences its Chapters.
        /// </summary>
        private void CtrlEncodingDetails_Load(object sender, EventArgs e)
        {
            this.SetupRestoreController();
            this.pnlRecordDetails.UpdateRecordDetails(this.RecordInfo);
            this.pnlRecordDetails.UpdateStatus("This video has been encoded into WMV format.");

            bool isBackStored = IsBackupAvailable();
            this.ShowRestoreControlSet(isBackStored);
        }


        private void btnRestore_Click(object sender, EventArgs e)
        {
            // Disabled before starting so a second click cannot launch another restore.
            CvUiUtil.UpdateControlEnableStatus(this.btnRestore, false);
            this.hdlCtrlRestore.Start(null);
        }

        private void btnClose_Click(object sender, EventArgs e)
        {
            // Closes the host only when this control sits directly on a Form; inside any other
            // container the click does nothing.
            if (this.Parent != null)
            {
                if (this.Parent is Form)
                {
                    ((Form)this.Parent).Close();
                }
            }
        }



        private void hdlCtrlRestore_ProcedureStarted(object sender, EventArgs e)
        {
            this.pnlRecordDetails.UpdateStatus("Restoring video to its original format.");
            CvUiUtil.UpdateControlVisibleStatus(this.prgProgress, true);
        }

        private void hdlCtrlRestore_ProcedureAborted(object sender, EventArgs e)
        {
            // Only CvEventArgs carries an exception; a null or other argument falls through to the
            // generic message.
            CvEventArgs ev = null;

            if (e != null)
            {
                if (e is CvEventArgs)
                {
                    ev = (CvEventArgs)e;
                }
            }

            string message = null;
            Exception error = ev != null ? ev.Exception : null;

            // Thread aborts and cancellations get a short message; any other exception is shown in
            // full through ToString, including its stack trace.
            if (error != null && (error is System.Threading.ThreadAbortException || error is OperationCanceledException))
            {
                message = "Restore process failed.";
            }
            else if (error != null)
            {
                message = string.Format("Process encountered an error while restoring video files.\r\n\r\n{0}", error.ToString());
            }
            else
            {
                message = "Process encountered an error while restoring video files.";
            }


            CvUiUtil.ShowMessageBox(MessageBoxButtons.OK, MessageBoxDefaultButton.Button1, "ElvaRia Library", MessageBoxIcon.Error, this, message);
        }

        private void hdlCtrlRestore_ProcedureFinished(object sender, EventArgs e)
        {
            this.pnlRecordDetails.UpdateStatus("This video has been restored to its original format.");
        }
        #endregion



        #region Normal Methods

        /// <summary>
        /// Returns true at the first chapter whose backup path is non-empty and exists on disk;
        /// with chapters A (empty path) and B (existing file) it skips A and returns true at B. No
        /// chapters, or no file present, gives false.
        /// </summary>
        private bool IsBackupAvailable()
        {
            foreach (var c in RecordInfo.Chapters)
            {
                string file = c.Value.BackupFilePath;

                if (!string.IsNullOrEmpty(file))
                {
                    if (File.Exists(file))
                    {
                        return true;
                    }
                }
            }
            return false;
        }


        /// <summary>
        /// Both controls start hidden in the designer; the progress bar is revealed separately when
        /// a restore starts.
        /// </summary>
        private void ShowRestoreControlSet(bool show)
        {
            CvUiUtil.UpdateControlVisibleStatus(this.lblProgress, show);
            CvUiUtil.UpdateControlVisibleStatus(this.btnRestore, show);
        }

        #region IDisposable Members

        protected override void Dispose(bool disposing)
        {
            if (disposing)
            {
                if (components != null)
                {
                    components.Dispose();
                }

                if (this.hdlCtrlRestore != null)
                {
                    this.hdlCtrlRestore.Dispose();
                }
            }

            base.Dispose(disposing);
        }
        #endregion

        #endregion

        #region Component Designer generated code

        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private IContainer components = null;

        private CtrlRecordDetailPanel pnlRecordDetails;
        private System.Windows.Forms.Button btnRestore;
        private System.Windows.Forms.Button btnClose;
        private System.Windows.Forms.ProgressBar prgProgress;
        private System.Windows.Forms.Label lblProgress;

        #region Windows Form Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.pnlRecordDetails = new CtrlRecordDetailPanel();
            this.btnClose = new System.Windows.Forms.Button();
            this.btnRestore = new System.Windows.Forms.Button();
            this.lblProgress = new System.Windows.Forms.Label();
            this.prgProgress = new System.Windows.Forms.ProgressBar();
            this.grbOption.SuspendLayout();
            this.SuspendLayout();
            // 
            // grbOption
            // 
            this.grbOption.Controls.Add(this.prgProgress);
            this.grbOption.Controls.Add(this.btnRestore);
            this.grbOption.Controls.Add(this.btnClose);
            this.grbOption.Controls.Add(this.pnlRecordDetails);
            this.grbOption.Controls.Add(this.lblProgress);
            this.grbOption.Size = new System.Drawing.Size(594, 197);
            // 
            // pnlRecordDetails
            // 
            this.pnlRecordDetails.Location = new System.Drawing.Point(3, 3);
            this.pnlRecordDetails.Name = "pnlRecordDetails";
            this.pnlRecordDetails.Size = new System.Drawing.Size(582, 69);
            this.pnlRecordDetails.TabIndex = 0;
            // 
            // btnClose
            // 
            this.btnClose.Location = new System.Drawing.Point(516, 168);
            this.btnClose.Name = "btnClose";
            this.btnClose.Size = new System.Drawing.Size(75, 23);
            this.btnClose.TabIndex = 4;
            this.btnClose.Text = "Close";
            this.btnClose.UseVisualStyleBackColor = true;
            this.btnClose.Click += new System.EventHandler(this.btnClose_Click);
            // 
            // btnRestore
            // 
            this.btnRestore.Location = new System.Drawing.Point(435, 168);
            this.btnRestore.Name = "btnRestore";
            this.btnRestore.Size = new System.Drawing.Size(75, 23);
            this.btnRestore.TabIndex = 3;
            this.btnRestore.Text = "Restore";
            this.btnRestore.UseVisualStyleBackColor = true;
            this.btnRestore.Visible = false;
            this.btnRestore.Click += new System.EventHandler(this.btnRestore_Click);
            // 
            // lblProgress
            // 
            this.lblProgress.Location = new System.Drawing.Point(3, 87);
            this.lblProgress.Name = "lblProgress";
            this.lblProgress.Size = new System.Drawing.Size(588, 23);
            this.lblProgress.TabIndex = 1;
            this.lblProgress.Text = "If you want to restore the video files to their original format, please press \"Re" +
                "store\" button below.";
            this.lblProgress.Visible = false;
            // 
            // prgProgress
            // 
            this.prgProgress.Location = new System.Drawing.Point(3, 103);
            this.prgProgress.Name = "prgProgress";
            this.prgProgress.Size = new System.Drawing.Size(588, 23);
            this.prgProgress.TabIndex = 2;
            this.prgProgress.Visible = false;

            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Name = "CtrlEncodingDetails";
            this.Size = new System.Drawing.Size(600, 238);
            this.Load += new System.EventHandler(this.CtrlEncodingDetails_Load);
            this.grbOption.ResumeLayout(false);
            this.ResumeLayout(false);
        }

        #endregion

        #endregion


    }
}
