namespace ElvaRia.Wizard.Library.Lincesing
{
    partial class LicensedContentLibrariesPage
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

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(LicensedContentLibrariesPage));
            this.imageListBox = new ImageListBox();
            this.BackButton = new System.Windows.Forms.Button();
            this.NoProductsLabel = new System.Windows.Forms.Label();
            this.NextButton = new System.Windows.Forms.Button();
            this.ButtonsPanel.SuspendLayout();
            this.ContentPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // ButtonsPanel
            // 
            this.ButtonsPanel.Controls.Add(this.NextButton);
            this.ButtonsPanel.Controls.Add(this.BackButton);
            // 
            // ContentPanel
            // 
            this.ContentPanel.Controls.Add(this.NoProductsLabel);
            this.ContentPanel.Controls.Add(this.imageListBox);
            this.ContentPanel.Controls.SetChildIndex(this.imageListBox, 0);
            this.ContentPanel.Controls.SetChildIndex(this.NoProductsLabel, 0);
            this.ContentPanel.Controls.SetChildIndex(this.TitleLabel, 0);
            // 
            // TitleLabel
            // 
            resources.ApplyResources(this.TitleLabel, "TitleLabel");
            // 
            // imageListBox
            // 
            this.imageListBox.BackColor = System.Drawing.Color.WhiteSmoke;
            this.imageListBox.BorderStyle = System.Windows.Forms.BorderStyle.None;
            resources.ApplyResources(this.imageListBox, "imageListBox");
            this.imageListBox.ForeColor = System.Drawing.Color.FromArgb(110, 110, 110);
            this.imageListBox.FormattingEnabled = true;
            this.imageListBox.Name = "imageListBox";
            // 
            // BackButton
            // 
            resources.ApplyResources(this.BackButton, "BackButton");
            this.BackButton.Name = "BackButton";
            this.BackButton.UseVisualStyleBackColor = true;
            this.BackButton.Click += new System.EventHandler(this.BackButton_Click);
            // 
            // NoProductsLabel
            // 
            resources.ApplyResources(this.NoProductsLabel, "NoProductsLabel");
            this.NoProductsLabel.Name = "NoProductsLabel";
            // 
            // NextButton
            // 
            resources.ApplyResources(this.NextButton, "NextButton");
            this.NextButton.Name = "NextButton";
            this.NextButton.UseVisualStyleBackColor = true;
            this.NextButton.Click += new System.EventHandler(this.NextButton_Click);
            // 
            // LicensedContentLibrariesPage
            // 
            resources.ApplyResources(this, "$this");
            this.Name = "LicensedContentLibrariesPage";
            this.ButtonsPanel.ResumeLayout(false);
            this.ContentPanel.ResumeLayout(false);
            this.ContentPanel.PerformLayout();
            this.ResumeLayout(false);
        }

        #endregion

        private ImageListBox imageListBox;
        private System.Windows.Forms.Button BackButton;
        private System.Windows.Forms.Label NoProductsLabel;
        private System.Windows.Forms.Button NextButton;
    }
}
