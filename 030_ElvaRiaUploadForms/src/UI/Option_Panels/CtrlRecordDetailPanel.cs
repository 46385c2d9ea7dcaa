/*
 * Shows one record's heading and a status line in two labels. UpdateRecordDetails writes the title
 * into the heading, prefixed with the series when there is one, and puts the bare title in a
 * tooltip. UpdateStatus sets or hides the status label through CvUiUtil.
 */
#region Using directives

using System;
using System.ComponentModel;
using System.Windows.Forms;

using ElvaRia.Upload.Forms.Models;

#endregion

namespace ElvaRia.Upload.Forms.UI.Option_Panels
{
    internal class CtrlRecordDetailPanel : UserControl
    {

        #region Constructor & Disposal

        public CtrlRecordDetailPanel()
        {
            InitializeComponent();
        }

        #endregion

        #region Control Procedures

        // UpdateRecordDetails
        //
        // Update record details.
        //
        // Written       : 25/11/2008 (Tuesday)
        // Last Modified : 25/11/2008 (Tuesday)

        public void UpdateRecordDetails(RecordDetails recordDetails)
        {
            // A null or empty title leaves the label and tooltip as they were, including the
            // designer text "Unknown Video Title" if nothing was set before. A null recordDetails
            // throws here.
            if (!string.IsNullOrEmpty(recordDetails.Title))
            {
                if (!string.IsNullOrEmpty(recordDetails.Series))
                {
                    // Series "News" and title "Late Edition" give "News: Late Edition".
                    lblVideoFullTitle.Text = String.Format(
                        "{0}: {1}",
                        recordDetails.Series,
                        recordDetails.Title);
                }
                else
                {
                    lblVideoFullTitle.Text = recordDetails.Title;
                }

                // The tooltip holds only the title, without the series prefix.
                tipManager.SetToolTip(lblVideoFullTitle, recordDetails.Title);
            }
        }

        // UpdateStatus
        //
        // Update current status. Clears the status message if string is empty.
        //
        // Written       : 25/11/2008 (Tuesday)
        // Last Modified : 25/11/2008 (Tuesday)

        public void UpdateStatus(string strStatus)
        {
            // Null or empty input hides the label but does not clear its old text.
            if (string.IsNullOrEmpty(strStatus))
            {
                CvUiUtil.UpdateControlVisibleStatus(lblRecordStatus, false);
                return;
            }
            // The text is updated before the label is shown again, so the previous status does not
            // appear when the label becomes visible.
            CvUiUtil.UpdateControlText(lblRecordStatus, strStatus);
            CvUiUtil.UpdateControlVisibleStatus(lblRecordStatus, true);
        }

        #endregion

        #region Clean up

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                // The tooltip was created with components as its container, so disposing
                // components releases the tooltip too.
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #endregion

        #region Windows Form Designer generated code

        private System.ComponentModel.IContainer components = null;
        private System.Windows.Forms.Label lblVideoFullTitle;
        private System.Windows.Forms.Label lblRecordStatus;
        private System.Windows.Forms.ToolTip tipManager;

        // InitializeComponent
        //
        // Initialise the control and reset the style.
        //
        // Written       : 25/11/2008 (Tuesday)
        // Last Modified : 25/11/2008 (Tuesday)
        private void InitializeComponent()
        {
            this.components = new System.ComponentModel.Container();
            this.lblVideoFullTitle = new System.Windows.Forms.Label();
            this.lblRecordStatus = new System.Windows.Forms.Label();
            this.tipManager = new System.Windows.Forms.ToolTip(this.components);
            this.SuspendLayout();
            // 
            // lblVideoFullTitle
            // 
            this.lblVideoFullTitle.Font = new System.Drawing.Font("Verdana", 12F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.lblVideoFullTitle.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(54)))), ((int)(((byte)(54)))), ((int)(((byte)(54)))));
            this.lblVideoFullTitle.Location = new System.Drawing.Point(0, 32);
            this.lblVideoFullTitle.Name = "lblVideoFullTitle";
            this.lblVideoFullTitle.Size = new System.Drawing.Size(579, 23);
            this.lblVideoFullTitle.TabIndex = 15;
            this.lblVideoFullTitle.Text = "Unknown Video Title";
            this.lblVideoFullTitle.TextAlign = System.Drawing.ContentAlignment.MiddleLeft;
            // 
            // lblRecordStatus
            // 
            this.lblRecordStatus.Anchor = ((System.Windows.Forms.AnchorStyles)((((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Bottom) 
            | System.Windows.Forms.AnchorStyles.Left) 
            | System.Windows.Forms.AnchorStyles.Right)));
            this.lblRecordStatus.Font = new System.Drawing.Font("Verdana", 12F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Pixel, ((byte)(0)));
            this.lblRecordStatus.ForeColor = System.Drawing.Color.FromArgb(((int)(((byte)(54)))), ((int)(((byte)(54)))), ((int)(((byte)(54)))));
            this.lblRecordStatus.Location = new System.Drawing.Point(0, 9);
            this.lblRecordStatus.Name = "lblRecordStatus";
            this.lblRecordStatus.Size = new System.Drawing.Size(582, 23);
            this.lblRecordStatus.TabIndex = 16;
            this.lblRecordStatus.Text = "[Status]";
            // 
            // CtrlRecordDetailPanel
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.lblRecordStatus);
            this.Controls.Add(this.lblVideoFullTitle);
            this.Name = "CtrlRecordDetailPanel";
            this.Size = new System.Drawing.Size(582, 69);
            this.ResumeLayout(false);

        }

        #endregion
    }
}
