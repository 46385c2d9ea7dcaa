namespace ElvaRia.Wizard.Library.Proxy
{
    partial class ProxyTesingPage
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
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(ProxyTesingPage));
            this.CancelButton = new System.Windows.Forms.Button();
            this.cycleProgressBar1 = new CycleProgressBar();
            this.cycleProgressBar2 = new CycleProgressBar();
            this.cycleProgressBar3 = new CycleProgressBar();
            this.cycleProgressBar4 = new CycleProgressBar();
            this.cycleProgressBar5 = new CycleProgressBar();
            this.cycleProgressBar6 = new CycleProgressBar();
            this.cycleProgressBar7 = new CycleProgressBar();
            this.cycleProgressBar8 = new CycleProgressBar();
            this.cycleProgressBar9 = new CycleProgressBar();
            this.BackButton = new System.Windows.Forms.Button();
            this.NextButton = new System.Windows.Forms.Button();
            this.ProxyButton = new System.Windows.Forms.Button();
            this.ButtonsPanel.SuspendLayout();
            this.ContentPanel.SuspendLayout();
            this.SuspendLayout();
            // 
            // ButtonsPanel
            // 
            this.ButtonsPanel.Controls.Add(this.ProxyButton);
            this.ButtonsPanel.Controls.Add(this.NextButton);
            this.ButtonsPanel.Controls.Add(this.BackButton);
            this.ButtonsPanel.Controls.Add(this.CancelButton);
            // 
            // ContentPanel
            // 
            this.ContentPanel.Controls.Add(this.cycleProgressBar9);
            this.ContentPanel.Controls.Add(this.cycleProgressBar8);
            this.ContentPanel.Controls.Add(this.cycleProgressBar7);
            this.ContentPanel.Controls.Add(this.cycleProgressBar6);
            this.ContentPanel.Controls.Add(this.cycleProgressBar5);
            this.ContentPanel.Controls.Add(this.cycleProgressBar4);
            this.ContentPanel.Controls.Add(this.cycleProgressBar3);
            this.ContentPanel.Controls.Add(this.cycleProgressBar2);
            this.ContentPanel.Controls.Add(this.cycleProgressBar1);
            this.ContentPanel.Controls.SetChildIndex(this.cycleProgressBar1, 0);
            this.ContentPanel.Controls.SetChildIndex(this.TitleLabel, 0);
            this.ContentPanel.Controls.SetChildIndex(this.cycleProgressBar2, 0);
            this.ContentPanel.Controls.SetChildIndex(this.cycleProgressBar3, 0);
            this.ContentPanel.Controls.SetChildIndex(this.cycleProgressBar4, 0);
            this.ContentPanel.Controls.SetChildIndex(this.cycleProgressBar5, 0);
            this.ContentPanel.Controls.SetChildIndex(this.cycleProgressBar6, 0);
            this.ContentPanel.Controls.SetChildIndex(this.cycleProgressBar7, 0);
            this.ContentPanel.Controls.SetChildIndex(this.cycleProgressBar8, 0);
            this.ContentPanel.Controls.SetChildIndex(this.cycleProgressBar9, 0);
            resources.ApplyResources(this.TitleLabel, "TitleLabel");
            // 
            // CancelButton
            // 
            resources.ApplyResources(this.CancelButton, "CancelButton");
            this.CancelButton.Name = "CancelButton";
            this.CancelButton.UseVisualStyleBackColor = true;
            this.CancelButton.Click += new System.EventHandler(this.CancelButton_Click);
            // 
            // cycleProgressBar1
            // 
            this.cycleProgressBar1.Image = CycleProgressBarImage.Processing;
            resources.ApplyResources(this.cycleProgressBar1, "cycleProgressBar1");
            this.cycleProgressBar1.Name = "cycleProgressBar1";
            // 
            // cycleProgressBar2
            // 
            this.cycleProgressBar2.Image = CycleProgressBarImage.Processing;
            resources.ApplyResources(this.cycleProgressBar2, "cycleProgressBar2");
            this.cycleProgressBar2.Name = "cycleProgressBar2";
            // 
            // cycleProgressBar3
            // 
            this.cycleProgressBar3.Image = CycleProgressBarImage.Processing;
            resources.ApplyResources(this.cycleProgressBar3, "cycleProgressBar3");
            this.cycleProgressBar3.Name = "cycleProgressBar3";
            // 
            // cycleProgressBar4
            // 
            this.cycleProgressBar4.Image = CycleProgressBarImage.Processing;
            resources.ApplyResources(this.cycleProgressBar4, "cycleProgressBar4");
            this.cycleProgressBar4.Name = "cycleProgressBar4";
            // 
            // cycleProgressBar5
            // 
            this.cycleProgressBar5.Image = CycleProgressBarImage.Processing;
            resources.ApplyResources(this.cycleProgressBar5, "cycleProgressBar5");
            this.cycleProgressBar5.Name = "cycleProgressBar5";
            // 
            // cycleProgressBar6
            // 
            this.cycleProgressBar6.Image = CycleProgressBarImage.Processing;
            resources.ApplyResources(this.cycleProgressBar6, "cycleProgressBar6");
            this.cycleProgressBar6.Name = "cycleProgressBar6";
            // 
            // cycleProgressBar7
            // 
            this.cycleProgressBar7.Image = CycleProgressBarImage.Processing;
            resources.ApplyResources(this.cycleProgressBar7, "cycleProgressBar7");
            this.cycleProgressBar7.Name = "cycleProgressBar7";
            // 
            // cycleProgressBar8
            // 
            this.cycleProgressBar8.Image = CycleProgressBarImage.Processing;
            resources.ApplyResources(this.cycleProgressBar8, "cycleProgressBar8");
            this.cycleProgressBar8.Name = "cycleProgressBar8";
            // 
            // cycleProgressBar9
            // 
            this.cycleProgressBar9.Image = CycleProgressBarImage.Processing;
            resources.ApplyResources(this.cycleProgressBar9, "cycleProgressBar9");
            this.cycleProgressBar9.Name = "cycleProgressBar9";
            // 
            // BackButton
            // 
            resources.ApplyResources(this.BackButton, "BackButton");
            this.BackButton.Name = "BackButton";
            this.BackButton.UseVisualStyleBackColor = true;
            this.BackButton.Click += new System.EventHandler(this.BackButton_Click);
            // 
            // NextButton
            // 
            resources.ApplyResources(this.NextButton, "NextButton");
            this.NextButton.Name = "NextButton";
            this.NextButton.UseVisualStyleBackColor = true;
            this.NextButton.Click += new System.EventHandler(this.NextButton_Click);            
            // 
            // ProxyButton 
            // 
            resources.ApplyResources(this.ProxyButton, "ProxyButton");
            this.ProxyButton.Name = "ProxyButton";
            this.ProxyButton.UseVisualStyleBackColor = true;
            this.ProxyButton.Click += new System.EventHandler(this.ProxyButton_Click);
            // 
			// ProxyTesingPage
			// 
            resources.ApplyResources(this, "$this");
            this.Name = "ProxyTesingPage";
            this.ButtonsPanel.ResumeLayout(false);
            this.ContentPanel.ResumeLayout(false);
            this.ContentPanel.PerformLayout();
            this.ResumeLayout(false);

        }

        #endregion

        private System.Windows.Forms.Button CancelButton;
        private CycleProgressBar cycleProgressBar9;
        private CycleProgressBar cycleProgressBar8;
        private CycleProgressBar cycleProgressBar7;
        private CycleProgressBar cycleProgressBar6;
        private CycleProgressBar cycleProgressBar5;
        private CycleProgressBar cycleProgressBar4;
        private CycleProgressBar cycleProgressBar3;
        private CycleProgressBar cycleProgressBar2;
        private CycleProgressBar cycleProgressBar1;
        private System.Windows.Forms.Button NextButton;
        private System.Windows.Forms.Button BackButton;
        private System.Windows.Forms.Button ProxyButton;
    }
}
