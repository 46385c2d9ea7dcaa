namespace ElvaRia.Player.Ui.Windows.Views.FrontPagePanels
{
    partial class FrontPageTrainingPanel
    {
        private System.ComponentModel.IContainer components = null;

        #region Component Designer generated code

        private void InitializeComponent()
        {
            this.pnlDescription = new FrontPageDescriptionPanel();
            this.pnlPortrait2 = new TraningPanelPortrait();
            this.pnlPortrait1 = new TraningPanelPortrait();
            this.pnlPortrait0 = new TraningPanelPortrait();
            this.SuspendLayout();
            // 
            // pnlDescription
            // 
            this.pnlDescription.Anchor = System.Windows.Forms.AnchorStyles.Right;
            this.pnlDescription.DescriptionContent = null;
            this.pnlDescription.DescriptionTitle = null;
            this.pnlDescription.DescriptionUrl = null;
            this.pnlDescription.Location = new System.Drawing.Point(676, 0);
            this.pnlDescription.Name = "pnlDescription";
            this.pnlDescription.Size = new System.Drawing.Size(141, 258);
            this.pnlDescription.TabIndex = 3;
            // 
            // pnlPortrait2
            // 
            this.pnlPortrait2.Location = new System.Drawing.Point(453, 16);
            this.pnlPortrait2.Name = "pnlPortrait2";
            this.pnlPortrait2.PortraitImage = null;
            this.pnlPortrait2.PortraitName = "[Portrait Name]";
            this.pnlPortrait2.PortraitUrl = null;
            this.pnlPortrait2.Size = new System.Drawing.Size(227, 226);
            this.pnlPortrait2.TabIndex = 2;
            // 
            // pnlPortrait1
            // 
            this.pnlPortrait1.Location = new System.Drawing.Point(226, 16);
            this.pnlPortrait1.Name = "pnlPortrait1";
            this.pnlPortrait1.PortraitImage = null;
            this.pnlPortrait1.PortraitName = "[Portrait Name]";
            this.pnlPortrait1.PortraitUrl = null;
            this.pnlPortrait1.Size = new System.Drawing.Size(227, 226);
            this.pnlPortrait1.TabIndex = 1;
            // 
            // pnlPortrait0
            // 
            this.pnlPortrait0.Location = new System.Drawing.Point(0, 16);
            this.pnlPortrait0.Name = "pnlPortrait0";
            this.pnlPortrait0.PortraitImage = null;
            this.pnlPortrait0.PortraitName = "[Portrait Name]";
            this.pnlPortrait0.PortraitUrl = null;
            this.pnlPortrait0.Size = new System.Drawing.Size(227, 226);
            this.pnlPortrait0.TabIndex = 0;
            // 
            // FrontPageTrainingPanel
            // 
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.pnlPortrait0);
            this.Controls.Add(this.pnlDescription);
            this.Controls.Add(this.pnlPortrait2);
            this.Controls.Add(this.pnlPortrait1);
            this.Name = "FrontPageTrainingPanel";
            this.Size = new System.Drawing.Size(820, 258);
            this.SizeChanged += new System.EventHandler(this.FrontPageTrainingPanel_SizeChanged);
            this.ResumeLayout(false);
        }

        #endregion

        private TraningPanelPortrait pnlPortrait0;
        private TraningPanelPortrait pnlPortrait1;
        private TraningPanelPortrait pnlPortrait2;
        private FrontPageDescriptionPanel pnlDescription;
    }
}
