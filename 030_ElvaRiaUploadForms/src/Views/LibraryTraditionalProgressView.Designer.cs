namespace ElvaRia.Upload.Forms.Views
{
    partial class LibraryTraditionalProgressView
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(LibraryTraditionalProgressView));
            this.lblProgressMessage = new System.Windows.Forms.Label();
            this.lblMainMessage = new System.Windows.Forms.Label();
            this.backgroundProgressBar = new System.Windows.Forms.ProgressBar();
            this.progressBarImage = new System.Windows.Forms.PictureBox();
            ((System.ComponentModel.ISupportInitialize)(this.progressBarImage)).BeginInit();
            this.SuspendLayout();
            // 
            // lblProgressMessage
            // 
            this.lblProgressMessage.Location = new System.Drawing.Point(8, 136);
            this.lblProgressMessage.Name = "lblProgressMessage";
            this.lblProgressMessage.Size = new System.Drawing.Size(336, 16);
            this.lblProgressMessage.TabIndex = 7;
            this.lblProgressMessage.TextAlign = System.Drawing.ContentAlignment.TopCenter;
            // 
            // lblMainMessage
            // 
            this.lblMainMessage.Font = new System.Drawing.Font("Microsoft Sans Serif", 14.25F, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, ((byte)(0)));
            this.lblMainMessage.Location = new System.Drawing.Point(8, 16);
            this.lblMainMessage.Name = "lblMainMessage";
            this.lblMainMessage.Size = new System.Drawing.Size(336, 48);
            this.lblMainMessage.TabIndex = 5;
            this.lblMainMessage.Text = "Loading ...";
            this.lblMainMessage.TextAlign = System.Drawing.ContentAlignment.MiddleCenter;
            // 
            // backgroundProgressBar
            // 
            this.backgroundProgressBar.Location = new System.Drawing.Point(8, 80);
            this.backgroundProgressBar.Name = "backgroundProgressBar";
            this.backgroundProgressBar.Size = new System.Drawing.Size(336, 48);
            this.backgroundProgressBar.TabIndex = 4;
            // 
            // progressBarImage
            // 
            this.progressBarImage.Image = ((System.Drawing.Image)(resources.GetObject("progressBarImage.Image")));
            this.progressBarImage.Location = new System.Drawing.Point(9, 81);
            this.progressBarImage.Name = "progressBarImage";
            this.progressBarImage.Size = new System.Drawing.Size(0, 46);
            this.progressBarImage.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage;
            this.progressBarImage.TabIndex = 6;
            this.progressBarImage.TabStop = false;
            // 
            // LibraryTraditionalProgressView
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.ClientSize = new System.Drawing.Size(352, 158);
            this.ControlBox = false;
            this.Controls.Add(this.lblProgressMessage);
            this.Controls.Add(this.progressBarImage);
            this.Controls.Add(this.lblMainMessage);
            this.Controls.Add(this.backgroundProgressBar);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedToolWindow;
            this.Icon = ((System.Drawing.Icon)(resources.GetObject("$this.Icon")));
            this.MaximizeBox = false;
            this.MinimizeBox = false;
            this.Name = "LibraryTraditionalProgressView";
            this.ShowInTaskbar = false;
            this.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen;
            this.Text = "LibraryTraditionalProgressView";
            ((System.ComponentModel.ISupportInitialize)(this.progressBarImage)).EndInit();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.Label lblProgressMessage;
        private System.Windows.Forms.PictureBox progressBarImage;
        private System.Windows.Forms.Label lblMainMessage;
        private System.Windows.Forms.ProgressBar backgroundProgressBar;
    }
}
