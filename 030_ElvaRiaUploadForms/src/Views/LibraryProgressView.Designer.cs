namespace ElvaRia.Upload.Forms.Views
{
    partial class LibraryProgressView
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
            this.lblMessage = new System.Windows.Forms.Label();
            this.prgProgress = new System.Windows.Forms.ProgressBar();
            this.SuspendLayout();

            #region Text Label
            this.lblMessage.Anchor = ((System.Windows.Forms.AnchorStyles.Top | System.Windows.Forms.AnchorStyles.Left) | System.Windows.Forms.AnchorStyles.Right);
            this.lblMessage.AutoEllipsis = true;
            this.lblMessage.Location = new System.Drawing.Point(256, 0);
            this.lblMessage.Name = "lblMessage";
            this.lblMessage.Size = new System.Drawing.Size(145, 24);
            this.lblMessage.TabIndex = 0;
            this.lblMessage.Text = "Retrieving Library Content...";
            this.lblMessage.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            this.lblMessage.Visible = false;
            #endregion
            #region Progress Bar
            this.prgProgress.Location = new System.Drawing.Point(0, 0);
            this.prgProgress.Margin = new System.Windows.Forms.Padding(0);
            this.prgProgress.Name = "prgProgress";
            this.prgProgress.Size = new System.Drawing.Size(248, 24);
            this.prgProgress.TabIndex = 1;
            #endregion

            this.Controls.Add(this.prgProgress);
            this.Controls.Add(this.lblMessage);
            this.Margin = new System.Windows.Forms.Padding(0);
            this.Name = "LibraryProgressView";
            this.Size = new System.Drawing.Size(597, 26);
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.Label lblMessage;
        private System.Windows.Forms.ProgressBar prgProgress;
    }
}
