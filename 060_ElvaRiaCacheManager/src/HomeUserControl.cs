/*
 * Shows a bold "Home User Detected" heading over a matching-coloured rule on a 522 by 448 panel;
 * the constructor only builds this layout and holds no other state.
 */
using System;
using System.Drawing;
using System.ComponentModel;
using System.Windows.Forms;

namespace ElvaRia.Cache.Manager
{
    /// <summary>
    /// Represents the user control used for Home Users
    /// </summary>
    public class HomeUserControl : UserControl
    {
        private System.Windows.Forms.Label lblTitle;
        /// <summary>
        /// Drawn as a 500-pixel line one pixel high, coloured to match the title text.
        /// </summary>
        private System.Windows.Forms.Label lblTitleUnderline;
        private System.ComponentModel.Container components = null;

        public HomeUserControl()
        {
            InitializeComponent();
        }

        /// <summary>
        /// Clean up any resources being used.
        /// </summary>
        protected override void Dispose( bool disposing )
        {
            if( disposing )
            {
                // Stays null because InitializeComponent never creates the container.
                if (components != null) 
                {
                    components.Dispose();
                }
            }

            base.Dispose( disposing );
        }

        #region UserControl Designer generated code

        private void InitializeComponent()
        {
            this.lblTitle = new System.Windows.Forms.Label();
            this.lblTitleUnderline = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // lblTitle
            // 
            this.lblTitle.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.lblTitle.Font = new System.Drawing.Font("Microsoft Sans Serif", 14.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, 0);
            this.lblTitle.ForeColor = System.Drawing.Color.FromArgb(26, 38, 52);
            this.lblTitle.Location = new System.Drawing.Point(12, 16);
            this.lblTitle.Name = "lblTitle";
            this.lblTitle.Size = new System.Drawing.Size(232, 24);
            this.lblTitle.TabIndex = 0;
            this.lblTitle.Text = "Home User Detected";
            // 
            // lblTitleUnderline
            // 
            this.lblTitleUnderline.BackColor = System.Drawing.Color.FromArgb(26, 38, 52);
            this.lblTitleUnderline.Location = new System.Drawing.Point(12, 44);
            this.lblTitleUnderline.Name = "lblTitleUnderline";
            this.lblTitleUnderline.Size = new System.Drawing.Size(500, 1);
            this.lblTitleUnderline.TabIndex = 1;
            this.lblTitleUnderline.Text = "label2";
            // 
            // HomeUserControl
            // 
            this.Controls.Add(this.lblTitleUnderline);
            this.Controls.Add(this.lblTitle);
            this.Name = "HomeUserControl";
            this.Size = new System.Drawing.Size(522, 448);
            this.ResumeLayout(false);
        }
        #endregion
    }
}
