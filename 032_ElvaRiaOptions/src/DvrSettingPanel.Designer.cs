namespace ElvaRia.Options
{
	partial class DvrSettingPanel
	{		
		#region Component Designer generated code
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
			if( disposing )
			{
				if(components != null)
				{
					components.Dispose();
				}
			}
			base.Dispose( disposing );
		}
        #endregion       
        
        #region Windows Form Designer generated code
        /// <summary> 
        /// Required method for Designer support - do not modify 
        /// the contents of this method with the code editor.
        /// </summary>
        private void InitializeComponent()
        {
            this.lblVmr = new System.Windows.Forms.Label();
            this.cmbVmr = new System.Windows.Forms.ComboBox();
            this.lblVmrDescription = new System.Windows.Forms.Label();
            this.chkElecardHaEnabled = new System.Windows.Forms.CheckBox();
            this.lblElecardHA = new System.Windows.Forms.Label();
            this.lblElecardHaDescription = new System.Windows.Forms.Label();
            this.lblTitle = new System.Windows.Forms.Label();
            this.lblVmrDescription02 = new System.Windows.Forms.Label();
            this.lblElecardHaDescription02 = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // lblVmr
            // 
            this.lblVmr.AutoSize = true;
            this.lblVmr.Location = new System.Drawing.Point(6, 41);
            this.lblVmr.Name = "lblVmr";
            this.lblVmr.Size = new System.Drawing.Size(31, 13);
            this.lblVmr.TabIndex = 0;
            this.lblVmr.Text = "VMR";
            this.lblVmr.Visible = false;
            // 
            // cmbVmr
            // 
            this.cmbVmr.DropDownStyle = System.Windows.Forms.ComboBoxStyle.DropDownList;
            this.cmbVmr.FormattingEnabled = true;
            this.cmbVmr.Location = new System.Drawing.Point(46, 80);
            this.cmbVmr.Name = "cmbVmr";
            this.cmbVmr.Size = new System.Drawing.Size(121, 21);
            this.cmbVmr.TabIndex = 1;
            // 
            // lblVmrDescription
            // 
            this.lblVmrDescription.AutoSize = true;
            this.lblVmrDescription.ImageAlign = System.Drawing.ContentAlignment.TopCenter;
            this.lblVmrDescription.Location = new System.Drawing.Point(43, 41);
            this.lblVmrDescription.Name = "lblVmrDescription";
            this.lblVmrDescription.Size = new System.Drawing.Size(433, 13);
            this.lblVmrDescription.TabIndex = 2;
            this.lblVmrDescription.Text = "Set the Video Mixing Renderer (VMR) to preview digital video using either VMR7 or" +
                " VMR9.";
            // 
            // chkElecardHaEnabled
            // 
            this.chkElecardHaEnabled.AutoSize = true;
            this.chkElecardHaEnabled.Location = new System.Drawing.Point(46, 176);
            this.chkElecardHaEnabled.Name = "chkElecardHaEnabled";
            this.chkElecardHaEnabled.Size = new System.Drawing.Size(209, 17);
            this.chkElecardHaEnabled.TabIndex = 4;
            this.chkElecardHaEnabled.Text = "Enable Elecard Hardware Acceleration";
            this.chkElecardHaEnabled.UseVisualStyleBackColor = true;
            // 
            // lblElecardHA
            // 
            this.lblElecardHA.AutoSize = true;
            this.lblElecardHA.Location = new System.Drawing.Point(6, 124);
            this.lblElecardHA.Name = "lblElecardHA";
            this.lblElecardHA.Size = new System.Drawing.Size(61, 13);
            this.lblElecardHA.TabIndex = 3;
            this.lblElecardHA.Text = "Elecard HA";
            this.lblElecardHA.Visible = false;
            // 
            // lblElecardHaDescription
            // 
            this.lblElecardHaDescription.AutoSize = true;
            this.lblElecardHaDescription.Location = new System.Drawing.Point(43, 124);
            this.lblElecardHaDescription.Name = "lblElecardHaDescription";
            this.lblElecardHaDescription.Size = new System.Drawing.Size(371, 13);
            this.lblElecardHaDescription.TabIndex = 5;
            this.lblElecardHaDescription.Text = "Enable/Disable the hardware acceleration on Elecard MPEG Video Decoder.\r\n";
            // 
            // lblTitle
            // 
            this.lblTitle.AutoSize = true;
            this.lblTitle.Font = new System.Drawing.Font("Microsoft Sans Serif", 15.75F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblTitle.Location = new System.Drawing.Point(3, 0);
            this.lblTitle.Name = "lblTitle";
            this.lblTitle.Size = new System.Drawing.Size(432, 25);
            this.lblTitle.TabIndex = 8;
            this.lblTitle.Text = "Digital Video Recorder Preview Settings";
            // 
            // lblVmrDescription02
            // 
            this.lblVmrDescription02.AutoSize = true;
            this.lblVmrDescription02.Location = new System.Drawing.Point(43, 59);
            this.lblVmrDescription02.Name = "lblVmrDescription02";
            this.lblVmrDescription02.Size = new System.Drawing.Size(406, 13);
            this.lblVmrDescription02.TabIndex = 10;
            this.lblVmrDescription02.Text = "Select VMR9 for appropriate DVR previewing on computers using ATI graphics card.";
            // 
            // lblElecardHaDescription02
            // 
            this.lblElecardHaDescription02.Location = new System.Drawing.Point(43, 142);
            this.lblElecardHaDescription02.Name = "lblElecardHaDescription02";
            this.lblElecardHaDescription02.Size = new System.Drawing.Size(450, 26);
            this.lblElecardHaDescription02.TabIndex = 11;
            this.lblElecardHaDescription02.Text = "Tick this option to enable Elecard HA for appropriate DVR previewing on computers" +
                " using ATI graphics card.";
            // 
            // DvrSettingPanel
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.Controls.Add(this.lblElecardHaDescription02);
            this.Controls.Add(this.lblVmrDescription02);
            this.Controls.Add(this.chkElecardHaEnabled);
            this.Controls.Add(this.cmbVmr);
            this.Controls.Add(this.lblTitle);
            this.Controls.Add(this.lblElecardHaDescription);
            this.Controls.Add(this.lblElecardHA);
            this.Controls.Add(this.lblVmrDescription);
            this.Controls.Add(this.lblVmr);
            this.Name = "DvrSettingPanel";
            this.ResumeLayout(false);
            this.PerformLayout();

		}
		#endregion

        private System.Windows.Forms.Label lblVmr;
        private System.Windows.Forms.ComboBox cmbVmr;
        private System.Windows.Forms.Label lblVmrDescription;
        private System.Windows.Forms.CheckBox chkElecardHaEnabled;
        private System.Windows.Forms.Label lblElecardHA;
        private System.Windows.Forms.Label lblElecardHaDescription;
        private System.Windows.Forms.Label lblTitle;
        private System.Windows.Forms.Label lblVmrDescription02;
        private System.Windows.Forms.Label lblElecardHaDescription02;
	}
}
