namespace ElvaRia.Wizard
{
    partial class ElevatedPage
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if (disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region 组件设计器生成的代码

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ElevatedPage));
            this.DescriptionLabel = new System.Windows.Forms.Label();
            this.RunAsButton = new System.Windows.Forms.Button();
            this.SkipButton = new System.Windows.Forms.Button();
            this.PreviousButton = new System.Windows.Forms.Button();
            this.ButtonsPanel.SuspendLayout();
            this.ContentPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // ButtonsPanel
            // 
            this.ButtonsPanel.Controls.Add(this.PreviousButton);
            this.ButtonsPanel.Controls.Add(this.SkipButton);
            this.ButtonsPanel.Controls.Add(this.RunAsButton);
            // 
            // ContentPanel
            // 
            this.ContentPanel.Controls.Add(this.DescriptionLabel);
            this.ContentPanel.Controls.SetChildIndex(this.TitleLabel, 0);
            this.ContentPanel.Controls.SetChildIndex(this.DescriptionLabel, 0);
            // 
            // DescriptionLabel
            // 
            this.DescriptionLabel.AutoEllipsis = true;
            this.DescriptionLabel.BackColor = System.Drawing.Color.Transparent;
            this.DescriptionLabel.ForeColor = System.Drawing.Color.FromArgb(119, 119, 119);
            resources.ApplyResources(this.DescriptionLabel, "DescriptionLabel");
            this.DescriptionLabel.Name = "DescriptionLabel";
            // 
            // RunAsButton
            // 
            resources.ApplyResources(this.RunAsButton, "RunAsButton");
            this.RunAsButton.Name = "RunAsButton";
            this.RunAsButton.UseVisualStyleBackColor = true;
            this.RunAsButton.Click += new System.EventHandler(this.RunAsButton_Click);
            // 
            // SkipButton
            // 
            resources.ApplyResources(this.SkipButton, "SkipButton");
            this.SkipButton.Name = "SkipButton";
            this.SkipButton.UseVisualStyleBackColor = true;
            this.SkipButton.Click += new System.EventHandler(this.SkipButton_Click);
            // 
            // PreviousButton
            // 
            resources.ApplyResources(this.PreviousButton, "PreviousButton");
            this.PreviousButton.Name = "PreviousButton";
            this.PreviousButton.UseVisualStyleBackColor = true;
            this.PreviousButton.Click += new System.EventHandler(this.PreviousButton_Click);
            // 
            // ElevatedPage
            // 
            resources.ApplyResources(this, "$this");
            this.Name = "ElevatedPage";
            this.ButtonsPanel.ResumeLayout(false);
            this.ButtonsPanel.PerformLayout();
            this.ContentPanel.ResumeLayout(false);
            this.ContentPanel.PerformLayout();
            this.ResumeLayout(false);
        }

        #endregion

        private System.Windows.Forms.Label DescriptionLabel;
        private System.Windows.Forms.Button RunAsButton;
        private System.Windows.Forms.Button SkipButton;
        private System.Windows.Forms.Button PreviousButton;
    }
}
