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
        /// <summary>
        /// Heading for the detected home user.
        /// </summary>
        private System.Windows.Forms.Label label1;
        /// <summary>
        /// One pixel high with the heading's colour, so it shows as an underline and its text never
        /// appears.
        /// </summary>
        private System.Windows.Forms.Label label2;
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
            this.label1 = new System.Windows.Forms.Label();
            this.label2 = new System.Windows.Forms.Label();
            this.SuspendLayout();
            // 
            // label1
            // 
            this.label1.FlatStyle = System.Windows.Forms.FlatStyle.System;
            this.label1.Font = new System.Drawing.Font("Microsoft Sans Serif", 14.25F, System.Drawing.FontStyle.Bold, System.Drawing.GraphicsUnit.Point, 0);
            this.label1.ForeColor = System.Drawing.Color.FromArgb(26, 38, 52);
            this.label1.Location = new System.Drawing.Point(12, 16);
            this.label1.Name = "label1";
            this.label1.Size = new System.Drawing.Size(232, 24);
            this.label1.TabIndex = 0;
            this.label1.Text = "Home User Detected";
            // 
            // label2
            // 
            this.label2.BackColor = System.Drawing.Color.FromArgb(26, 38, 52);
            this.label2.Location = new System.Drawing.Point(12, 44);
            this.label2.Name = "label2";
            this.label2.Size = new System.Drawing.Size(500, 1);
            this.label2.TabIndex = 1;
            this.label2.Text = "label2";
            // 
            // HomeUserControl
            // 
            this.Controls.Add(this.label2);
            this.Controls.Add(this.label1);
            this.Name = "HomeUserControl";
            this.Size = new System.Drawing.Size(522, 448);
            this.ResumeLayout(false);
        }
        #endregion
    }
}
