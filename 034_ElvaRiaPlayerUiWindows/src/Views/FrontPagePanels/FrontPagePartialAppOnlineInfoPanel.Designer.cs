namespace ElvaRia.Player.Ui.Windows.Views.FrontPagePanels
{
    partial class FrontPagePartialAppOnlineInfoPanel
    {
        private System.ComponentModel.IContainer components = null;

        #region Component Designer generated code

        private void InitializeComponent()
        {
            this.pnlCore = new FrontPagePartialAppOnlineInfoCorePanel();
            this.SuspendLayout();
            // 
            // pnlCore
            // 
            this.pnlCore.Location = new System.Drawing.Point(0, 0);
            this.pnlCore.Name = "pnlCore";
            this.pnlCore.Size = new System.Drawing.Size(816, 297);
            this.pnlCore.TabIndex = 0;
            // 
            // FrontPagePartialAppOnlineInfoPanel
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.pnlCore);
            this.Name = "FrontPagePartialAppOnlineInfoPanel";
            this.Size = new System.Drawing.Size(816, 297);
            this.SizeChanged += new System.EventHandler(this.FrontPagePartialAppOnlineInfoPanel_SizeChanged);
            this.ResumeLayout(false);
        }

        #endregion

        private FrontPagePartialAppOnlineInfoCorePanel pnlCore;
    }
}
