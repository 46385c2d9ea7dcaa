namespace ElvaRia.Wizard
{
    partial class MainForm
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

        #region Windows 窗体设计器生成的代码

        private void InitializeComponent()
        {
            System.ComponentModel.ComponentResourceManager resources = new System.ComponentModel.ComponentResourceManager(typeof(MainForm));
            this.pictureBox1 = new System.Windows.Forms.PictureBox();
            this.WizardNameLabel = new System.Windows.Forms.Label();
            this.wizardPageHost = new ElvaRia.Wizard.WizardPageHost();
            this.navigator = new ElvaRia.Wizard.Navigator();
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).BeginInit();
            this.SuspendLayout();
            // 
            // pictureBox1
            // 
            this.pictureBox1.Image = global::ElvaRia.Wizard.Properties.Resources.WizardArrowSmall;
            resources.ApplyResources(this.pictureBox1, "pictureBox1");
            this.pictureBox1.Name = "pictureBox1";
            this.pictureBox1.TabStop = false;
            // 
            // WizardNameLabel
            // 
            resources.ApplyResources(this.WizardNameLabel, "WizardNameLabel");
            this.WizardNameLabel.ForeColor = System.Drawing.Color.FromArgb(84, 84, 84);
            this.WizardNameLabel.Name = "WizardNameLabel";
            // 
            // wizardPageHost
            // 
            this.wizardPageHost.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            resources.ApplyResources(this.wizardPageHost, "wizardPageHost");
            this.wizardPageHost.Name = "wizardPageHost";
            // 
            // navigator
            // 
            this.navigator.BackColor = System.Drawing.Color.Transparent;
            this.navigator.BorderStyle = System.Windows.Forms.BorderStyle.FixedSingle;
            resources.ApplyResources(this.navigator, "navigator");
            this.navigator.Name = "navigator";
            // 
            // MainForm
            // 
            resources.ApplyResources(this, "$this");
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.WizardNameLabel);
            this.Controls.Add(this.pictureBox1);
            this.Controls.Add(this.wizardPageHost);
            this.Controls.Add(this.navigator);
            this.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog;
            this.MaximizeBox = false;
            this.Name = "MainForm";
            ((System.ComponentModel.ISupportInitialize)(this.pictureBox1)).EndInit();
            this.ResumeLayout(false);
            this.PerformLayout();
        }

        #endregion

        private Navigator navigator;
        private WizardPageHost wizardPageHost;
        private System.Windows.Forms.PictureBox pictureBox1;
        private System.Windows.Forms.Label WizardNameLabel;
    }
}
