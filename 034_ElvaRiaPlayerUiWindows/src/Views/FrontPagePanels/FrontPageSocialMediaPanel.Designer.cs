namespace ElvaRia.Player.Ui.Windows.Views.FrontPagePanels
{
    partial class FrontPageSocialMediaPanel
    {
        private System.ComponentModel.IContainer components = null;

        #region Component Designer generated code

        private void InitializeComponent()
        {
            this.pnlSocialMediaIcons = new FrontPageSocialMediaPanelIcons();
            this.pnlDescription = new FrontPageDescriptionPanel();
            this.SuspendLayout();
            // 
            // pnlSocialMediaIcons
            // 
            this.pnlSocialMediaIcons.Location = new System.Drawing.Point(126, 3);
            this.pnlSocialMediaIcons.Name = "pnlSocialMediaIcons";
            this.pnlSocialMediaIcons.Size = new System.Drawing.Size(258, 141);
            this.pnlSocialMediaIcons.TabIndex = 1;
            // 
            // pnlDescription
            // 
            this.pnlDescription.CorePanelPadding = new System.Windows.Forms.Padding(0);
            this.pnlDescription.DescriptionContent = null;
            this.pnlDescription.DescriptionTitle = null;
            this.pnlDescription.DescriptionUrl = null;
            this.pnlDescription.Location = new System.Drawing.Point(3, 3);
            this.pnlDescription.Name = "pnlDescription";
            this.pnlDescription.Size = new System.Drawing.Size(127, 141);
            this.pnlDescription.TabIndex = 0;
            // 
            // FrontPageSocialMediaPanel
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.pnlSocialMediaIcons);
            this.Controls.Add(this.pnlDescription);
            this.Name = "FrontPageSocialMediaPanel";
            this.Size = new System.Drawing.Size(397, 147);
            this.SizeChanged += new System.EventHandler(this.FrontPageSocialMediaPanel_SizeChanged);
            this.ResumeLayout(false);
        }

        #endregion

        private FrontPageDescriptionPanel pnlDescription;
        private FrontPageSocialMediaPanelIcons pnlSocialMediaIcons;
    }
}
