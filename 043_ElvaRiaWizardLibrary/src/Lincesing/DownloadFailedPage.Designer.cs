namespace ElvaRia.Wizard.Library.Lincesing
{
    partial class DownloadFailedPage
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(DownloadFailedPage));
            this.label1 = new System.Windows.Forms.Label();
            this.EnableManualActivateCheckBox = new System.Windows.Forms.CheckBox();
            this.NextButton = new System.Windows.Forms.Button();
            this.BackButton = new System.Windows.Forms.Button();
            this.ButtonsPanel.SuspendLayout();
            this.ContentPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // ErrorMessageLabel
            // 
            this.ErrorMessageLabel.AutoEllipsis = true;
            resources.ApplyResources(this.ErrorMessageLabel, "ErrorMessageLabel");
            // 
            // ButtonsPanel
            // 
            this.ButtonsPanel.Controls.Add(this.BackButton);
            this.ButtonsPanel.Controls.Add(this.NextButton);
            // 
            // ContentPanel
            // 
            this.ContentPanel.Controls.Add(this.label1);
            this.ContentPanel.Controls.Add(this.EnableManualActivateCheckBox);
            this.ContentPanel.Controls.SetChildIndex(this.EnableManualActivateCheckBox, 0);
            this.ContentPanel.Controls.SetChildIndex(this.ErrorMessageLabel, 0);
            this.ContentPanel.Controls.SetChildIndex(this.label1, 0);
            this.ContentPanel.Controls.SetChildIndex(this.TitleLabel, 0);
            // 
            // TitleLabel
            // 
            resources.ApplyResources(this.TitleLabel, "TitleLabel");
            // 
            // label1
            // 
            resources.ApplyResources(this.label1, "label1");
            this.label1.Name = "label1";
            // 
            // EnableManualActivateCheckBox
            // 
            resources.ApplyResources(this.EnableManualActivateCheckBox, "EnableManualActivateCheckBox");
            this.EnableManualActivateCheckBox.Name = "EnableManualActivateCheckBox";
            this.EnableManualActivateCheckBox.UseVisualStyleBackColor = true;
            // 
            // NextButton
            // 
            resources.ApplyResources(this.NextButton, "NextButton");
            this.NextButton.Name = "NextButton";
            this.NextButton.UseVisualStyleBackColor = true;
            this.NextButton.Click += new System.EventHandler(this.NextButton_Click);
            // 
            // BackButton
            // 
            resources.ApplyResources(this.BackButton, "BackButton");
            this.BackButton.Name = "BackButton";
            this.BackButton.UseVisualStyleBackColor = true;
            this.BackButton.Click += new System.EventHandler(this.BackButton_Click);
            // 
            // DownloadFailedPage
            // 
            resources.ApplyResources(this, "$this");
            this.Name = "DownloadFailedPage";
            this.ButtonsPanel.ResumeLayout(false);
            this.ContentPanel.ResumeLayout(false);
            this.ContentPanel.PerformLayout();
            this.ResumeLayout(false);
        }

        #endregion

        private System.Windows.Forms.Label label1;
        private System.Windows.Forms.CheckBox EnableManualActivateCheckBox;
        private System.Windows.Forms.Button NextButton;
        private System.Windows.Forms.Button BackButton;
    }
}
