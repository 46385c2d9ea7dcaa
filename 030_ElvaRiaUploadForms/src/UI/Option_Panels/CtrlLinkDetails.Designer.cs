namespace ElvaRia.Upload.Forms.UI.Option_Panels
{
	partial class CtrlLinkDetails
	{
		/// <summary> 
		/// Required designer variable.
		/// </summary>
		private System.ComponentModel.IContainer components = null;

		#region Component Designer generated code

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

		/// <summary> 
		/// Required method for Designer support - do not modify 
		/// the contents of this method with the code editor.
		/// </summary>
		private void InitializeComponent()
		{
			this.txtNetworkLink = new System.Windows.Forms.TextBox();
			this.btnCopyNetworkLink = new System.Windows.Forms.Button();
			this.btnPreviewNetworkLink = new System.Windows.Forms.Button();
			this.btnCopyEmbeddedLink = new System.Windows.Forms.Button();
			this.txtEmbeddedLink = new System.Windows.Forms.TextBox();
			this.pnlLinkDetails = new System.Windows.Forms.Panel();
			this.lblEmbeddedLinkNotice = new System.Windows.Forms.Label();
			this.lblNetworkLink = new System.Windows.Forms.Label();
			this.lblEmbeddedLink = new System.Windows.Forms.Label();
			this.pnlRecordDetails = new ElvaRia.Upload.Forms.UI.Option_Panels.CtrlRecordDetailPanel();
			this.lnkRedo = new System.Windows.Forms.LinkLabel();
			this.lblRedoPrefix = new System.Windows.Forms.Label();
			this.lblRedoPostfix = new System.Windows.Forms.Label();
			this.chkAutoStart = new System.Windows.Forms.CheckBox();
			this.grbOption.SuspendLayout();
			this.pnlLinkDetails.SuspendLayout();
			this.SuspendLayout();
			// 
			// grbOption
			// 
			this.grbOption.Controls.Add(this.chkAutoStart);
			this.grbOption.Controls.Add(this.lblRedoPostfix);
			this.grbOption.Controls.Add(this.lnkRedo);
			this.grbOption.Controls.Add(this.lblRedoPrefix);
			this.grbOption.Controls.Add(this.pnlRecordDetails);
			this.grbOption.Controls.Add(this.pnlLinkDetails);
			this.grbOption.Location = new System.Drawing.Point(3, 29);
			this.grbOption.Size = new System.Drawing.Size(594, 224);
			this.grbOption.Text = "Link Details";
			// 
			// txtNetworkLink
			// 
			this.txtNetworkLink.Font = new System.Drawing.Font("Verdana", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
			this.txtNetworkLink.Location = new System.Drawing.Point(3, 26);
			this.txtNetworkLink.Name = "txtNetworkLink";
			this.txtNetworkLink.Size = new System.Drawing.Size(452, 22);
			this.txtNetworkLink.TabIndex = 1;
			this.txtNetworkLink.Text = "(No record is assigned.)";
			// 
			// btnCopyNetworkLink
			// 
			this.btnCopyNetworkLink.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
			this.btnCopyNetworkLink.Location = new System.Drawing.Point(461, 24);
			this.btnCopyNetworkLink.Name = "btnCopyNetworkLink";
			this.btnCopyNetworkLink.Size = new System.Drawing.Size(53, 23);
			this.btnCopyNetworkLink.TabIndex = 2;
			this.btnCopyNetworkLink.Text = "Copy";
			this.btnCopyNetworkLink.UseVisualStyleBackColor = true;
			this.btnCopyNetworkLink.Click += new System.EventHandler(this.btnCopyNetworkLink_Click);
			// 
			// btnPreviewNetworkLink
			// 
			this.btnPreviewNetworkLink.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
			this.btnPreviewNetworkLink.Location = new System.Drawing.Point(520, 24);
			this.btnPreviewNetworkLink.Name = "btnPreviewNetworkLink";
			this.btnPreviewNetworkLink.Size = new System.Drawing.Size(53, 23);
			this.btnPreviewNetworkLink.TabIndex = 3;
			this.btnPreviewNetworkLink.Text = "Preview";
			this.btnPreviewNetworkLink.UseVisualStyleBackColor = true;
			this.btnPreviewNetworkLink.Click += new System.EventHandler(this.btnPreviewNetworkLink_Click);
			// 
			// btnCopyEmbeddedLink
			// 
			this.btnCopyEmbeddedLink.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
			this.btnCopyEmbeddedLink.Location = new System.Drawing.Point(461, 74);
			this.btnCopyEmbeddedLink.Name = "btnCopyEmbeddedLink";
			this.btnCopyEmbeddedLink.Size = new System.Drawing.Size(53, 23);
			this.btnCopyEmbeddedLink.TabIndex = 6;
			this.btnCopyEmbeddedLink.Text = "Copy";
			this.btnCopyEmbeddedLink.UseVisualStyleBackColor = true;
			this.btnCopyEmbeddedLink.Visible = false;
			this.btnCopyEmbeddedLink.Click += new System.EventHandler(this.btnCopyEmbeddedLink_Click);
			// 
			// txtEmbeddedLink
			// 
			this.txtEmbeddedLink.Font = new System.Drawing.Font("Verdana", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
			this.txtEmbeddedLink.Location = new System.Drawing.Point(3, 76);
			this.txtEmbeddedLink.Name = "txtEmbeddedLink";
			this.txtEmbeddedLink.Size = new System.Drawing.Size(452, 22);
			this.txtEmbeddedLink.TabIndex = 5;
			this.txtEmbeddedLink.Text = "(No record is assigned.)";
			this.txtEmbeddedLink.Visible = false;
			// 
			// pnlLinkDetails
			// 
			this.pnlLinkDetails.Controls.Add(this.lblEmbeddedLinkNotice);
			this.pnlLinkDetails.Controls.Add(this.txtEmbeddedLink);
			this.pnlLinkDetails.Controls.Add(this.txtNetworkLink);
			this.pnlLinkDetails.Controls.Add(this.btnCopyNetworkLink);
			this.pnlLinkDetails.Controls.Add(this.btnCopyEmbeddedLink);
			this.pnlLinkDetails.Controls.Add(this.btnPreviewNetworkLink);
			this.pnlLinkDetails.Controls.Add(this.lblNetworkLink);
			this.pnlLinkDetails.Controls.Add(this.lblEmbeddedLink);
			this.pnlLinkDetails.Location = new System.Drawing.Point(9, 84);
			this.pnlLinkDetails.Name = "pnlLinkDetails";
			this.pnlLinkDetails.Size = new System.Drawing.Size(585, 104);
			this.pnlLinkDetails.TabIndex = 10;
			// 
			// lblEmbeddedLinkNotice
			// 
			this.lblEmbeddedLinkNotice.Font = new System.Drawing.Font("Verdana", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
			this.lblEmbeddedLinkNotice.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(54)))), ((int)(((byte)(54)))), ((int)(((byte)(54)))));
			this.lblEmbeddedLinkNotice.Location = new System.Drawing.Point(3, 65);
			this.lblEmbeddedLinkNotice.Name = "lblEmbeddedLinkNotice";
			this.lblEmbeddedLinkNotice.Size = new System.Drawing.Size(564, 23);
			this.lblEmbeddedLinkNotice.TabIndex = 17;
			this.lblEmbeddedLinkNotice.Text = "Note: The embedded link can be obtained in ElvaRia Online.";
			// 
			// lblNetworkLink
			// 
			this.lblNetworkLink.Font = new System.Drawing.Font("Verdana", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
			this.lblNetworkLink.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(54)))), ((int)(((byte)(54)))), ((int)(((byte)(54)))));
			this.lblNetworkLink.Location = new System.Drawing.Point(3, 5);
			this.lblNetworkLink.Name = "lblNetworkLink";
			this.lblNetworkLink.Size = new System.Drawing.Size(251, 23);
			this.lblNetworkLink.TabIndex = 15;
			this.lblNetworkLink.Text = "Network Link";
			this.lblNetworkLink.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			// 
			// lblEmbeddedLink
			// 
			this.lblEmbeddedLink.Font = new System.Drawing.Font("Verdana", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
			this.lblEmbeddedLink.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(54)))), ((int)(((byte)(54)))), ((int)(((byte)(54)))));
			this.lblEmbeddedLink.Location = new System.Drawing.Point(6, 55);
			this.lblEmbeddedLink.Name = "lblEmbeddedLink";
			this.lblEmbeddedLink.Size = new System.Drawing.Size(251, 23);
			this.lblEmbeddedLink.TabIndex = 16;
			this.lblEmbeddedLink.Text = "Embedded Link";
			this.lblEmbeddedLink.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
			this.lblEmbeddedLink.Visible = false;
			// 
			// pnlRecordDetails
			// 
			this.pnlRecordDetails.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(54)))), ((int)(((byte)(54)))), ((int)(((byte)(54)))));
			this.pnlRecordDetails.Location = new System.Drawing.Point(9, 13);
			this.pnlRecordDetails.Name = "pnlRecordDetails";
			this.pnlRecordDetails.Size = new System.Drawing.Size(582, 69);
			this.pnlRecordDetails.TabIndex = 11;
			// 
			// lnkRedo
			// 
			this.lnkRedo.AutoSize = true;
			this.lnkRedo.Font = new System.Drawing.Font("Verdana", 9.75F);
			this.lnkRedo.Location = new System.Drawing.Point(116, 188);
			this.lnkRedo.Name = "lnkRedo";
			this.lnkRedo.Size = new System.Drawing.Size(71, 16);
			this.lnkRedo.TabIndex = 12;
			this.lnkRedo.TabStop = true;
			this.lnkRedo.Text = "click here";
			this.lnkRedo.Visible = false;
			this.lnkRedo.LinkClicked += new System.Windows.Forms.LinkLabelLinkClickedEventHandler(this.lnkRedo_LinkClicked);
			// 
			// lblRedoPrefix
			// 
			this.lblRedoPrefix.AutoSize = true;
			this.lblRedoPrefix.Font = new System.Drawing.Font("Verdana", 9.75F);
			this.lblRedoPrefix.ForeColor = System.Drawing.SystemColors.AppWorkspace;
			this.lblRedoPrefix.Location = new System.Drawing.Point(6, 188);
			this.lblRedoPrefix.Name = "lblRedoPrefix";
			this.lblRedoPrefix.Size = new System.Drawing.Size(150, 16);
			this.lblRedoPrefix.TabIndex = 13;
			this.lblRedoPrefix.Text = "If you would like to...";
			this.lblRedoPrefix.Visible = false;
			// 
			// lblRedoPostfix
			// 
			this.lblRedoPostfix.AutoSize = true;
			this.lblRedoPostfix.Font = new System.Drawing.Font("Microsoft Sans Serif", 8.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
			this.lblRedoPostfix.Location = new System.Drawing.Point(175, 188);
			this.lblRedoPostfix.Name = "lblRedoPostfix";
			this.lblRedoPostfix.Size = new System.Drawing.Size(10, 13);
			this.lblRedoPostfix.TabIndex = 14;
			this.lblRedoPostfix.Text = ".";
			this.lblRedoPostfix.Visible = false;
			// 
			// chkAutoStart
			// 
			this.chkAutoStart.AutoSize = true;
			this.chkAutoStart.CheckAlign = System.Drawing.ContentAlignment.MiddleRight;
			this.chkAutoStart.Font = new System.Drawing.Font("Verdana", 9.75F);
			this.chkAutoStart.ForeColor = System.Drawing.SystemColors.AppWorkspace;
			this.chkAutoStart.Location = new System.Drawing.Point(417, 194);
			this.chkAutoStart.Name = "chkAutoStart";
			this.chkAutoStart.RightToLeft = System.Windows.Forms.RightToLeft.No;
			this.chkAutoStart.Size = new System.Drawing.Size(103, 20);
			this.chkAutoStart.TabIndex = 16;
			this.chkAutoStart.Text = "Auto Start:";
			this.chkAutoStart.UseVisualStyleBackColor = true;
			this.chkAutoStart.Visible = false;
			this.chkAutoStart.CheckedChanged += new System.EventHandler(this.chkAutoStart_CheckedChanged);
			// 
			// CtrlLinkDetails
			// 
			this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
			this.Name = "CtrlLinkDetails";
			this.Size = new System.Drawing.Size(600, 256);
			this.Load += new System.EventHandler(this.CtrlLinkDetails_Load);
			this.grbOption.ResumeLayout(false);
			this.grbOption.PerformLayout();
			this.pnlLinkDetails.ResumeLayout(false);
			this.pnlLinkDetails.PerformLayout();
			this.ResumeLayout(false);

		}

		#endregion
		private System.Windows.Forms.Button btnCopyNetworkLink;
		private System.Windows.Forms.TextBox txtNetworkLink;
		private System.Windows.Forms.Button btnCopyEmbeddedLink;
		private System.Windows.Forms.TextBox txtEmbeddedLink;
		private System.Windows.Forms.Button btnPreviewNetworkLink;
		private System.Windows.Forms.Panel pnlLinkDetails;
		private System.Windows.Forms.Label lblNetworkLink;
		private CtrlRecordDetailPanel pnlRecordDetails;
		private System.Windows.Forms.Label lblEmbeddedLink;
		private System.Windows.Forms.LinkLabel lnkRedo;
		private System.Windows.Forms.Label lblRedoPrefix;
		private System.Windows.Forms.Label lblRedoPostfix;
		private System.Windows.Forms.CheckBox chkAutoStart;
		private System.Windows.Forms.Label lblEmbeddedLinkNotice;
	}
}
