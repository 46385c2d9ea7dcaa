namespace ElvaRia.Wizard.Library.Lincesing
{
    partial class ActivateTypePage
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ActivateTypePage));
            this.label2 = new System.Windows.Forms.Label();
            this.AutoActivateRadioButton = new System.Windows.Forms.RadioButton();
            this.radioButton2 = new System.Windows.Forms.RadioButton();
            this.PreviousButton = new System.Windows.Forms.Button();
            this.SkipButton = new System.Windows.Forms.Button();
            this.NextButton = new System.Windows.Forms.Button();
            this.ButtonsPanel.SuspendLayout();
            this.ContentPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // ButtonsPanel
            // 
            this.ButtonsPanel.Controls.Add(this.NextButton);
            this.ButtonsPanel.Controls.Add(this.PreviousButton);
            this.ButtonsPanel.Controls.Add(this.SkipButton);
            // 
            // ContentPanel
            // 
            this.ContentPanel.Controls.Add(this.label2);
            this.ContentPanel.Controls.Add(this.radioButton2);
            this.ContentPanel.Controls.Add(this.AutoActivateRadioButton);
            this.ContentPanel.Controls.SetChildIndex(this.TitleLabel, 0);
            this.ContentPanel.Controls.SetChildIndex(this.AutoActivateRadioButton, 0);
            this.ContentPanel.Controls.SetChildIndex(this.radioButton2, 0);
            this.ContentPanel.Controls.SetChildIndex(this.label2, 0);
            // 
            // TitleLabel
            // 
            resources.ApplyResources(this.TitleLabel, "TitleLabel");
            // 
            // label2
            // 
            resources.ApplyResources(this.label2, "label2");
            this.label2.Name = "label2";
            // 
            // AutoActivateRadioButton
            // 
            resources.ApplyResources(this.AutoActivateRadioButton, "AutoActivateRadioButton");
            this.AutoActivateRadioButton.Checked = true;
            this.AutoActivateRadioButton.Name = "AutoActivateRadioButton";
            this.AutoActivateRadioButton.TabStop = true;
            this.AutoActivateRadioButton.UseVisualStyleBackColor = true;
            // 
            // radioButton2
            // 
            resources.ApplyResources(this.radioButton2, "radioButton2");
            this.radioButton2.Name = "radioButton2";
            this.radioButton2.UseVisualStyleBackColor = true;
            // 
            // PreviousButton
            // 
            resources.ApplyResources(this.PreviousButton, "PreviousButton");
            this.PreviousButton.Name = "PreviousButton";
            this.PreviousButton.Click += new System.EventHandler(this.PreviousButton_Click);
            // 
            // SkipButton
            // 
            resources.ApplyResources(this.SkipButton, "SkipButton");
            this.SkipButton.Name = "SkipButton";
            this.SkipButton.Click += new System.EventHandler(this.SkipButton_Click);
            // 
            // NextButton
            // 
            resources.ApplyResources(this.NextButton, "NextButton");
            this.NextButton.Name = "NextButton";
            this.NextButton.Click += new System.EventHandler(this.NextButton_Click);
            // 
            // ActivateTypePage
            // 
            resources.ApplyResources(this, "$this");
            this.Name = "ActivateTypePage";
            this.ButtonsPanel.ResumeLayout(false);
            this.ButtonsPanel.PerformLayout();
            this.ContentPanel.ResumeLayout(false);
            this.ContentPanel.PerformLayout();
            this.ResumeLayout(false);
        }

        #endregion

        private System.Windows.Forms.Label label2;
        private System.Windows.Forms.RadioButton radioButton2;
        private System.Windows.Forms.RadioButton AutoActivateRadioButton;
        private System.Windows.Forms.Button NextButton;
        private System.Windows.Forms.Button PreviousButton;
        private System.Windows.Forms.Button SkipButton;
    }
}
