namespace ElvaRia.Options
{
    partial class EditPlayerPreviewSettingPanel
    {
        /// <summary> 
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary> 
        /// Clean up any resources being used.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.lblTitle = new System.Windows.Forms.Label();
            this.lblElecardHA = new System.Windows.Forms.Label();
            this.chkElecardHaEnabled = new System.Windows.Forms.CheckBox();
            this.cmbVmr = new System.Windows.Forms.ComboBox();
            this.lblVmr = new System.Windows.Forms.Label();
            this.lblPanelDescription = new System.Windows.Forms.Label();
            this.lblVmrDescription02 = new System.Windows.Forms.Label();
            this.lblVmrDescription = new System.Windows.Forms.Label();
            this.lblElecardHaDescription02 = new System.Windows.Forms.Label();
            this.lblElecardHaDescription = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // lblTitle
            // 
            this.lblTitle.AutoSize = true;
            this.lblTitle.Font = new System.Drawing.Font("Microsoft Sans Serif", 15.75F, ((System.Drawing.FontStyle)((System.Drawing.FontStyle.Regular | System.Drawing.FontStyle.Bold))), System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblTitle.Location = new System.Drawing.Point(3, 0);
            this.lblTitle.Name = "lblTitle";
            this.lblTitle.Size = new System.Drawing.Size(187, 25);
            this.lblTitle.TabIndex = 15;
            this.lblTitle.Text = "Video Rendering";
            // 
            // lblElecardHA
            // 
            this.lblElecardHA.AutoSize = true;
            this.lblElecardHA.Location = new System.Drawing.Point(6, 166);
            this.lblElecardHA.Name = "lblElecardHA";
            this.lblElecardHA.Size = new System.Drawing.Size(61, 13);
            this.lblElecardHA.TabIndex = 12;
            this.lblElecardHA.Text = "Elecard HA";
            this.lblElecardHA.Visible = false;
            // 
            // chkElecardHaEnabled
            // 
            this.chkElecardHaEnabled.AutoSize = true;
            this.chkElecardHaEnabled.Location = new System.Drawing.Point(46, 218);
            this.chkElecardHaEnabled.Name = "chkElecardHaEnabled";
            this.chkElecardHaEnabled.Size = new System.Drawing.Size(209, 17);
            this.chkElecardHaEnabled.TabIndex = 13;
            this.chkElecardHaEnabled.Text = "Enable Elecard Hardware Acceleration";
            this.chkElecardHaEnabled.UseVisualStyleBackColor = true;
            // 
            // cmbVmr
            // 
            this.cmbVmr.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbVmr.FormattingEnabled = true;
            this.cmbVmr.Location = new System.Drawing.Point(46, 122);
            this.cmbVmr.Name = "cmbVmr";
            this.cmbVmr.Size = new System.Drawing.Size(121, 21);
            this.cmbVmr.TabIndex = 10;
            // 
            // lblVmr
            // 
            this.lblVmr.AutoSize = true;
            this.lblVmr.Location = new System.Drawing.Point(6, 57);
            this.lblVmr.Name = "lblVmr";
            this.lblVmr.Size = new System.Drawing.Size(31, 13);
            this.lblVmr.TabIndex = 9;
            this.lblVmr.Text = "VMR";
            this.lblVmr.Visible = false;
            // 
            // lblPanelDescription
            // 
            this.lblPanelDescription.AutoSize = true;
            this.lblPanelDescription.Location = new System.Drawing.Point(6, 30);
            this.lblPanelDescription.Name = "lblPanelDescription";
            this.lblPanelDescription.Size = new System.Drawing.Size(463, 13);
            this.lblPanelDescription.TabIndex = 16;
            this.lblPanelDescription.Text = "These settings affect both the DVR and ElvaRia 24-7 video editors as well as DV" +
                "R previewing.";
            // 
            // lblVmrDescription02
            // 
            this.lblVmrDescription02.Location = new System.Drawing.Point(43, 88);
            this.lblVmrDescription02.Name = "lblVmrDescription02";
            this.lblVmrDescription02.Size = new System.Drawing.Size(450, 26);
            this.lblVmrDescription02.TabIndex = 18;
            this.lblVmrDescription02.Text = "Select VMR9 for most systems with the option of VMR7 for older systems and EVR fo" +
                "r modern systems when required.";
            // 
            // lblVmrDescription
            // 
            this.lblVmrDescription.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.lblVmrDescription.Location = new System.Drawing.Point(43, 57);
            this.lblVmrDescription.Name = "lblVmrDescription";
            this.lblVmrDescription.Size = new System.Drawing.Size(450, 26);
            this.lblVmrDescription.TabIndex = 17;
            this.lblVmrDescription.Text = "The Video Mixing Renderer option allows to fine tune the video preview utilised b" +
                "y DVR and the video editor in the ElvaRia DVR and 24-7 Manager.";
            // 
            // lblElecardHaDescription02
            // 
            this.lblElecardHaDescription02.Location = new System.Drawing.Point(43, 184);
            this.lblElecardHaDescription02.Name = "lblElecardHaDescription02";
            this.lblElecardHaDescription02.Size = new System.Drawing.Size(450, 26);
            this.lblElecardHaDescription02.TabIndex = 20;
            this.lblElecardHaDescription02.Text = "Tick this option to enable Elecard HA for appropriate DVR previewing on computers" +
                " using ATI graphics card.";
            // 
            // lblElecardHaDescription
            // 
            this.lblElecardHaDescription.AutoSize = true;
            this.lblElecardHaDescription.Location = new System.Drawing.Point(43, 166);
            this.lblElecardHaDescription.Name = "lblElecardHaDescription";
            this.lblElecardHaDescription.Size = new System.Drawing.Size(369, 13);
            this.lblElecardHaDescription.TabIndex = 19;
            this.lblElecardHaDescription.Text = "Enable/disable the hardware acceleration on Elecard MPEG Video Decoder.\r\n";
            // 
            // EditPlayerPreviewSettingPanel
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.lblElecardHaDescription02);
            this.Controls.Add(this.lblElecardHaDescription);
            this.Controls.Add(this.chkElecardHaEnabled);
            this.Controls.Add(this.lblVmrDescription02);
            this.Controls.Add(this.lblVmrDescription);
            this.Controls.Add(this.lblPanelDescription);
            this.Controls.Add(this.lblTitle);
            this.Controls.Add(this.cmbVmr);
            this.Controls.Add(this.lblVmr);
            this.Controls.Add(this.lblElecardHA);
            this.Name = "EditPlayerPreviewSettingPanel";
            this.ResumeLayout(false);
            this.PerformLayout();

        }

        #endregion

        private System.Windows.Forms.Label lblTitle;
        private System.Windows.Forms.Label lblElecardHA;
        private System.Windows.Forms.CheckBox chkElecardHaEnabled;
        private System.Windows.Forms.ComboBox cmbVmr;
        private System.Windows.Forms.Label lblVmr;
        private System.Windows.Forms.Label lblPanelDescription;
        private System.Windows.Forms.Label lblVmrDescription02;
        private System.Windows.Forms.Label lblVmrDescription;
        private System.Windows.Forms.Label lblElecardHaDescription02;
        private System.Windows.Forms.Label lblElecardHaDescription;
    }
}
