namespace ElvaRia.Upload.Forms.UI.Option_Panels
{
    partial class CtrlGenerateLinks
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
            this.components = new System.ComponentModel.Container();
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(CtrlGenerateLinks));
            this.tblConversionDetails = new XPTable.Models.Table();
            this.mdlCnvDetailColumn = new XPTable.Models.ColumnModel();
            this.imgColStatus = new XPTable.Models.ImageColumn();
            this.txtColNumber = new XPTable.Models.NumberColumn();
            this.txtColTitle = new XPTable.Models.TextColumn();
            this.txtColProgress = new XPTable.Models.ProgressBarColumn();
            this.txtColStatus = new XPTable.Models.TextColumn();
            this.imgColIndicator = new XPTable.Models.ImageColumn();
            this.txtColDescription = new XPTable.Models.TextColumn();
            this.mdlCnvDetailTable = new XPTable.Models.TableModel();
            this.btnProceed = new System.Windows.Forms.Button();
            this.lblDescription = new System.Windows.Forms.Label();
            this.imgLstCnvStatus = new System.Windows.Forms.ImageList(this.components);
            this.pnlRecordDetails = new ElvaRia.Upload.Forms.UI.Option_Panels.CtrlRecordDetailPanel();
            this.chkOverwriteConvertedFiles = new System.Windows.Forms.CheckBox();
            this.grbOption.SuspendLayout();
            ((System.ComponentModel.ISupportInitialize)(this.tblConversionDetails)).BeginInit();
            this.SuspendLayout();
            // 
            // grbOption
            // 
            this.grbOption.Controls.Add(this.chkOverwriteConvertedFiles);
            this.grbOption.Controls.Add(this.btnProceed);
            this.grbOption.Controls.Add(this.tblConversionDetails);
            this.grbOption.Controls.Add(this.lblDescription);
            this.grbOption.Controls.Add(this.pnlRecordDetails);
            this.grbOption.Location = new System.Drawing.Point(6, 38);
            this.grbOption.Text = "Conversion Details";
            // 
            // tblConversionDetails
            // 
            this.tblConversionDetails.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom)
                        | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.tblConversionDetails.ColumnModel = this.mdlCnvDetailColumn;
            this.tblConversionDetails.ColumnResizing = false;
            this.tblConversionDetails.EnableToolTips = true;
            this.tblConversionDetails.FullRowSelect = true;
            this.tblConversionDetails.HeaderStyle = System.Windows.Forms.ColumnHeaderStyle.Nonclickable;
            this.tblConversionDetails.Location = new System.Drawing.Point(6, 76);
            this.tblConversionDetails.Name = "tblConversionDetails";
            this.tblConversionDetails.NoItemsText = "There are no chapters in this record.";
            this.tblConversionDetails.Size = new System.Drawing.Size(582, 207);
            this.tblConversionDetails.TabIndex = 2;
            this.tblConversionDetails.TableModel = this.mdlCnvDetailTable;
            this.tblConversionDetails.Text = "Conversion Details";
            this.tblConversionDetails.ToolTipAutoPopDelay = 50000;
            this.tblConversionDetails.SizeChanged += new System.EventHandler(this.tblConversionDetails_SizeChanged);
            // 
            // mdlCnvDetailColumn
            // 
            this.mdlCnvDetailColumn.Columns.AddRange(new XPTable.Models.Column[] {
            this.imgColStatus,
            this.txtColNumber,
            this.txtColTitle,
            this.txtColProgress,
            this.txtColStatus,
            this.imgColIndicator,
            this.txtColDescription});
            this.mdlCnvDetailColumn.HeaderHeight = 25;
            // 
            // imgColStatus
            // 
            this.imgColStatus.Width = 25;
            // 
            // txtColNumber
            // 
            this.txtColNumber.Editable = false;
            this.txtColNumber.Sortable = false;
            this.txtColNumber.Text = "#";
            this.txtColNumber.Width = 25;
            // 
            // txtColTitle
            // 
            this.txtColTitle.Editable = false;
            this.txtColTitle.Sortable = false;
            this.txtColTitle.Text = "Title";
            this.txtColTitle.Width = 170;
            // 
            // txtColProgress
            // 
            this.txtColProgress.Editable = true;
            this.txtColProgress.Sortable = false;
            this.txtColProgress.Text = "Progress";
            this.txtColProgress.Width = 155;
            // 
            // txtColStatus
            // 
            this.txtColStatus.Editable = false;
            this.txtColStatus.Sortable = false;
            this.txtColStatus.Text = "Status";
            this.txtColStatus.Width = 160;
            // 
            // imgColIndicator
            // 
            this.imgColIndicator.Width = 25;
            // 
            // txtColDescription
            // 
            this.txtColDescription.Text = "Description";
            this.txtColDescription.Visible = false;
            this.txtColDescription.Width = 125;
            // 
            // mdlCnvDetailTable
            // 
            this.mdlCnvDetailTable.RowHeight = 25;
            // 
            // btnProceed
            // 
            this.btnProceed.Anchor = ((System.Windows.Forms.AnchorStyles)((System.Windows.Forms.AnchorStyles.Bottom | System.Windows.Forms.AnchorStyles.Right)));
            this.btnProceed.Location = new System.Drawing.Point(513, 289);
            this.btnProceed.Name = "btnProceed";
            this.btnProceed.Size = new System.Drawing.Size(75, 23);
            this.btnProceed.TabIndex = 3;
            this.btnProceed.Text = "Generate";
            this.btnProceed.UseVisualStyleBackColor = true;
            this.btnProceed.Click += new System.EventHandler(this.btnProceed_Click);
            // 
            // lblDescription
            // 
            this.lblDescription.Anchor = ((System.Windows.Forms.AnchorStyles)(((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left)
                        | System.Windows.Forms.AnchorStyles.Right)));
            this.lblDescription.AutoSize = true;
            this.lblDescription.Location = new System.Drawing.Point(6, 52);
            this.lblDescription.Name = "lblDescription";
            this.lblDescription.Size = new System.Drawing.Size(530, 13);
            this.lblDescription.TabIndex = 4;
            this.lblDescription.Text = "The Wireless cache hasn\'t been created. You can create the cache files by pressin" +
    "g \"Generate\" button below.";
            // 
            // imgLstCnvStatus
            // 
            this.imgLstCnvStatus.ImageStream = ((System.Windows.Forms.ImageListStreamer)(resources.GetObject("imgLstCnvStatus.ImageStream")));
            this.imgLstCnvStatus.TransparentColor = System.Drawing.Color.Transparent;
            this.imgLstCnvStatus.Images.SetKeyName(0, "Complete_OK_17.png");
            this.imgLstCnvStatus.Images.SetKeyName(1, "SeriousWarning_15.png");
            // 
            // pnlRecordDetails
            // 
            this.pnlRecordDetails.Location = new System.Drawing.Point(6, -25);
            this.pnlRecordDetails.Name = "pnlRecordDetails";
            this.pnlRecordDetails.Size = new System.Drawing.Size(582, 69);
            this.pnlRecordDetails.TabIndex = 12;
            // 
            // chkOverwriteConvertedFiles
            // 
            this.chkOverwriteConvertedFiles.AutoSize = true;
            this.chkOverwriteConvertedFiles.Location = new System.Drawing.Point(9, 289);
            this.chkOverwriteConvertedFiles.Name = "chkOverwriteConvertedFiles";
            this.chkOverwriteConvertedFiles.Size = new System.Drawing.Size(193, 17);
            this.chkOverwriteConvertedFiles.TabIndex = 13;
            this.chkOverwriteConvertedFiles.Text = "Overwrite files converted previously";
            this.chkOverwriteConvertedFiles.UseVisualStyleBackColor = true;
            this.chkOverwriteConvertedFiles.Visible = false;
            this.chkOverwriteConvertedFiles.CheckedChanged += new System.EventHandler(this.chkOverwriteConvertedFiles_CheckedChanged);
            // 
            // CtrlGenerateLinks
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.Name = "CtrlGenerateLinks";
            this.Load += new System.EventHandler(this.CtrlGenerateLinks_Load);
            this.Disposed += new System.EventHandler(this.CtrlGenerateLinks_Disposed);
            this.grbOption.ResumeLayout(false);
            this.grbOption.PerformLayout();
            ((System.ComponentModel.ISupportInitialize)(this.tblConversionDetails)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.Button btnProceed;
        private XPTable.Models.Table tblConversionDetails;
        private XPTable.Models.TableModel mdlCnvDetailTable;
        private XPTable.Models.ColumnModel mdlCnvDetailColumn;
        private XPTable.Models.NumberColumn txtColNumber;
        private XPTable.Models.TextColumn txtColTitle;
        private XPTable.Models.ProgressBarColumn txtColProgress;
        private XPTable.Models.TextColumn txtColStatus;
        private System.Windows.Forms.Label lblDescription;
        private XPTable.Models.TextColumn txtColDescription;
        private System.Windows.Forms.ImageList imgLstCnvStatus;
        private XPTable.Models.ImageColumn imgColStatus;
        private CtrlRecordDetailPanel pnlRecordDetails;
        private System.Windows.Forms.CheckBox chkOverwriteConvertedFiles;
        private XPTable.Models.ImageColumn imgColIndicator;
    }
}
