namespace ElvaRia.Player.Ui.Windows.Views.FrontPagePanels
{
    partial class FrontPagePartialAppOnlineInfoCorePanel
    {
        private System.ComponentModel.IContainer components = null;

        protected override void Dispose(bool disposing)
        {
            if(disposing && (components != null))
            {
                components.Dispose();
            }
            base.Dispose(disposing);
        }

        #region Component Designer generated code

        private void InitializeComponent()
        {
            this.pnlOnline = new FrontPageSocialMediaPanel();
            this.pnlInfo = new FrontPageInfoPanel();
            this.pnlApp = new FrontPageAppPanel();
            this.SuspendLayout();
            // 
            // pnlOnline
            // 
            this.pnlOnline.BackColor = System.Drawing.Color.White;
            this.pnlOnline.Location = new System.Drawing.Point(420, 0);
            this.pnlOnline.Name = "pnlOnline";
            this.pnlOnline.Size = new System.Drawing.Size(397, 147);
            this.pnlOnline.TabIndex = 10;
            // 
            // pnlInfo
            // 
            this.pnlInfo.BackColor = System.Drawing.Color.White;
            this.pnlInfo.Location = new System.Drawing.Point(420, 153);
            this.pnlInfo.Name = "pnlInfo";
            this.pnlInfo.Size = new System.Drawing.Size(397, 144);
            this.pnlInfo.TabIndex = 11;
            // 
            // pnlApp
            // 
            this.pnlApp.BackColor = System.Drawing.Color.White;
            this.pnlApp.Location = new System.Drawing.Point(0, 0);
            this.pnlApp.Name = "pnlApp";
            this.pnlApp.Size = new System.Drawing.Size(414, 297);
            this.pnlApp.TabIndex = 8;
            // 
            // FrontPagePartialAppOnlineInfoCorePanel
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.pnlOnline);
            this.Controls.Add(this.pnlInfo);
            this.Controls.Add(this.pnlApp);
            this.Name = "FrontPagePartialAppOnlineInfoCorePanel";
            this.Size = new System.Drawing.Size(816, 297);
            this.Load += new System.EventHandler(this.FrontPagePartialAppOnlineInfoCorePanel_Load);
            this.SizeChanged += new System.EventHandler(this.FrontPagePartialAppOnlineInfoCorePanel_SizeChanged);
            this.ResumeLayout(false);
        }

        #endregion

        private FrontPageAppPanel pnlApp;
        private FrontPageSocialMediaPanel pnlOnline;
        private FrontPageInfoPanel pnlInfo;
    }
}
