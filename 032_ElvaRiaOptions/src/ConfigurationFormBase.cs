/*
 * Provides the shared options dialog: a fixed dialog with a tree on the left, a scrolling content
 * panel on the right, and OK and Cancel buttons. Pressing OK asks each IOptionPanel sitting
 * directly in the content panel to save, then closes the form; Cancel only closes it. Derived
 * forms fill the tree and the content panel through the two protected fields.
 */
using System;
using System.ComponentModel;
using System.Windows.Forms;



namespace ElvaRia.Options
{
    public class ConfigurationFormBase : Form
    {
        public ConfigurationFormBase()
        {
            InitializeComponent();
        }

        #region Event Handlers ==================================

        # region Form Control Events
        /// <summary>
        /// If any panel's SaveChanges throws, CloseForm is skipped and the exception is dropped, so
        /// the dialog stays open while panels saved before it keep their changes.
        /// </summary>
        private void btnOK_Click(object sender, EventArgs e)
        {
            try
            {
                SaveChanges();
                CloseForm();
            }
            catch
            {
            }
        }

        private void btnCancel_Click(object sender, EventArgs e)
        {
            this.CloseForm();
        }
        #endregion
        #endregion

        #region Private Methods ----------------------------
        private void SaveChanges()
        {
            // Hidden panels are saved too, in the order they sit in the Controls collection;
            // controls that are not IOptionPanel are passed over.
            foreach (Control ctrl in pnlOptionContent.Controls)
            {
                IOptionPanel panel = ctrl as IOptionPanel;
                if (panel != null)
                {
                    panel.SaveChanges();
                }
            }
        }

        private void CloseForm()
        {
            try { this.Close(); }
            catch { }
        }

        #endregion

        #region Auto-generated code of Windows Form Class

        #region Disposing Logic ----------------
        /// <summary>
        /// Clean up any resources being used.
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

        #region Component Designer generated code ---------------
        private System.ComponentModel.IContainer components;
        private Panel pnlMainConfiguration;
        private SplitContainer ctnMainConfigureation;
        private Label lblCmdSeparator;
        private Button btnCancel;
        private ElvaRia.CvControls.UAC.CvUACButton btnOK;

        /// <summary>
        /// Required method for Designer support - do not modify
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ConfigurationFormBase));
            this.pnlMainConfiguration = new System.Windows.Forms.Panel();
            this.ctnMainConfigureation = new System.Windows.Forms.SplitContainer();
            this.tvConfigurationOptions = new System.Windows.Forms.TreeView();
            this.pnlOptionContent = new System.Windows.Forms.Panel();
            this.lblCmdSeparator = new System.Windows.Forms.Label();
            this.btnCancel = new System.Windows.Forms.Button();
            this.btnOK = new ElvaRia.CvControls.UAC.CvUACButton();
            this.pnlMainConfiguration.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.ctnMainConfigureation)).BeginInit();
            this.ctnMainConfigureation.Panel1.SuspendLayout();
            this.ctnMainConfigureation.Panel2.SuspendLayout();
            this.ctnMainConfigureation.SuspendLayout();
            this.SuspendLayout();
            // 
            // pnlMainConfiguration
            // 
            this.pnlMainConfiguration.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.pnlMainConfiguration.Controls.Add(this.ctnMainConfigureation);
            this.pnlMainConfiguration.Location = new System.Drawing.Point(12, 12);
            this.pnlMainConfiguration.Name = "pnlMainConfiguration";
            this.pnlMainConfiguration.Size = new System.Drawing.Size(648, 338);
            this.pnlMainConfiguration.TabIndex = 0;
            // 
            // ctnMainConfigureation
            // 
            this.ctnMainConfigureation.Dock = System.Windows.Forms.DockStyle.Fill;
            this.ctnMainConfigureation.FixedPanel = System.Windows.Forms.FixedPanel.Panel1;
            this.ctnMainConfigureation.IsSplitterFixed = true;
            this.ctnMainConfigureation.Location = new System.Drawing.Point(0, 0);
            this.ctnMainConfigureation.Name = "ctnMainConfigureation";
            // 
            // ctnMainConfigureation.Panel1
            // 
            this.ctnMainConfigureation.Panel1.Controls.Add(this.tvConfigurationOptions);
            // 
            // ctnMainConfigureation.Panel2
            // 
            this.ctnMainConfigureation.Panel2.Controls.Add(this.pnlOptionContent);
            this.ctnMainConfigureation.Size = new System.Drawing.Size(648, 338);
            this.ctnMainConfigureation.SplitterDistance = 148;
            this.ctnMainConfigureation.TabIndex = 0;
            // 
            // tvConfigurationOptions
            // 
            this.tvConfigurationOptions.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.tvConfigurationOptions.Location = new System.Drawing.Point(3, 3);
            this.tvConfigurationOptions.Name = "tvConfigurationOptions";
            this.tvConfigurationOptions.Size = new System.Drawing.Size(142, 332);
            this.tvConfigurationOptions.TabIndex = 0;
            // 
            // pnlOptionContent
            // 
            this.pnlOptionContent.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.pnlOptionContent.AutoScroll = true;
            this.pnlOptionContent.Location = new System.Drawing.Point(-1, 0);
            this.pnlOptionContent.Name = "pnlOptionContent";
            this.pnlOptionContent.Size = new System.Drawing.Size(497, 338);
            this.pnlOptionContent.TabIndex = 0;
            // 
            // lblCmdSeparator
            // 
            this.lblCmdSeparator.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Left) 
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.lblCmdSeparator.BorderStyle = System.Windows.Forms.BorderStyle.Fixed3D;
            this.lblCmdSeparator.Location = new System.Drawing.Point(163, 351);
            this.lblCmdSeparator.Name = "lblCmdSeparator";
            this.lblCmdSeparator.Size = new System.Drawing.Size(497, 1);
            this.lblCmdSeparator.TabIndex = 0;
            this.lblCmdSeparator.Visible = false;
            // 
            // btnCancel
            // 
            this.btnCancel.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnCancel.DialogResult = System.Windows.Forms.DialogResult.Cancel;
            this.btnCancel.Location = new System.Drawing.Point(585, 356);
            this.btnCancel.Name = "btnCancel";
            this.btnCancel.Size = new System.Drawing.Size(75, 23);
            this.btnCancel.TabIndex = 2;
            this.btnCancel.Text = "Cancel";
            this.btnCancel.UseVisualStyleBackColor = true;
            this.btnCancel.Click += new System.EventHandler(this.btnCancel_Click);
            // 
            // btnOK
            // 
            this.btnOK.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnOK.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.btnOK.Location = new System.Drawing.Point(504, 356);
            this.btnOK.Name = "btnOK";
            this.btnOK.Size = new System.Drawing.Size(75, 23);
            this.btnOK.TabIndex = 1;
            this.btnOK.Text = "OK";
            this.btnOK.UseVisualStyleBackColor = true;
            this.btnOK.Click += new System.EventHandler(this.btnOK_Click);
            // 
            // ConfigurationFormBase
            // 
            this.AcceptButton = this.btnOK;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.CancelButton = this.btnCancel;
            this.ClientSize = new System.Drawing.Size(672, 391);
            this.Controls.Add(this.btnOK);
            this.Controls.Add(this.btnCancel);
            this.Controls.Add(this.lblCmdSeparator);
            this.Controls.Add(this.pnlMainConfiguration);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.Name = "ConfigurationFormBase";
            this.Text = "Configuration";
            this.pnlMainConfiguration.ResumeLayout(false);
            this.ctnMainConfigureation.Panel1.ResumeLayout(false);
            this.ctnMainConfigureation.Panel2.ResumeLayout(false);
            ((System.ComponentModel.ISupportInitialize)(this.ctnMainConfigureation)).EndInit();
            this.ctnMainConfigureation.ResumeLayout(false);
            this.ResumeLayout(false);

        }
        #endregion Windows Form Designer generated code
        #endregion
        /// <summary>
        /// Protected so derived forms can add tree nodes and option panels.
        /// </summary>
        protected TreeView tvConfigurationOptions;
        protected Panel pnlOptionContent;
    }
}
