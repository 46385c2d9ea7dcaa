namespace ElvaRia.Player.Ui.Windows.Views.FrontPagePanels
{
    partial class FrontPageSocialMediaPanelIcons
    {
        private System.ComponentModel.IContainer components = null;

        #region Component Designer generated code

        private void InitializeComponent()
        {
            this.SuspendLayout();
            // 
            // FrontPageSocialMediaPanelIcons
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Name = "FrontPageSocialMediaPanelIcons";
            this.Size = new System.Drawing.Size(450, 117);
            this.SizeChanged += new System.EventHandler(this.FrontPageSocialMediaPanelIcons_SizeChanged);
            this.ResumeLayout(false);
        }

        #endregion
    }
}
