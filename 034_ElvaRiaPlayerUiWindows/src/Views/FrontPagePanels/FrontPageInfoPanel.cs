namespace ElvaRia.Player.Ui.Windows.Views.FrontPagePanels {
    using System;
    using System.ComponentModel;
    using System.ComponentModel.Design;
    using System.Drawing;
    using System.Linq;
    using System.Windows.Forms;
    using ElvaRia.Player.Ui.Windows.Resources.FrontPagePanels;
    using ElvaRia.Player.Ui.Windows.ViewControllers;
    using ElvaRia.Player.Ui.Windows.ViewControllers.FrontPagePanels;
    using ElvaRia.Player.Ui.Windows.Models;
    using ElvaRia.Library.Components;

    /// <summary>
    /// The panel in the FrontPage for displaying ElvaRia Information.
    /// </summary>
    internal class FrontPageInfoPanel : UserControl, IServiceProvider {
        /// <summary>
        /// The service object for IServiceProvider related operations.
        /// </summary>
        private ServiceContainer services;

        /// <summary>
        /// The <c>ControlBorderViewController</c> object.
        /// </summary>
        private ControlBorderViewController borderMgr;

        /// <summary>
        /// The <c>UrlLinkedControlViewController</c> object.
        /// </summary>
        private UrlLinkedControlViewController urlMgr;

        /// <summary>
        /// The <c>FrontPageInfoLayoutViewController</c> object.
        /// </summary>
        private FrontPageInfoLayoutViewController layoutMgr;

        /// <summary>
        /// The <c>ToolTip</c> object.
        /// </summary>
        private ToolTip toolTip;

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// The description panel.
        /// </summary>
        private FrontPageDescriptionPanel pnlDescription;

        /// <summary>
        /// The info picture.
        /// </summary>
        private PictureBox picInfo;

        /// <summary>
        /// Returns the service object of the specified type.
        /// </summary>
        /// <param name="serviceType">An object that specifies the type of service object to get</param>
        /// <returns>A service object of type serviceType.-or- null if there is no service object of type serviceType</returns>
        object IServiceProvider.GetService(Type serviceType) {
            // Until InitializeServices has run there is no container, so every lookup returns null
            // instead of throwing.
            return (this.services == null) ? null : services.GetService(serviceType);
        }

        /// <summary>
        /// Initializes the <c>FrontPageInfoPanel</c> class.
        /// </summary>
        public FrontPageInfoPanel() {
            // Creates picInfo and pnlDescription, which the rest of the constructor reads.
            this.InitializeComponent();

            // Must exist before InitializeColors, which registers the border with it.
            this.borderMgr = new ControlBorderViewController(this);
            this.InitializeColors();

            this.urlMgr = new UrlLinkedControlViewController(this);
            this.layoutMgr = new FrontPageInfoLayoutViewController(this);
            this.toolTip = new ToolTip();

            // set descrition values.
            this.pnlDescription.DescriptionTitle = FrontPageStrings.infoTitle;
            this.pnlDescription.DescriptionContent = FrontPageStrings.infoDescription;
            this.pnlDescription.DescriptionUrl = FrontPageUrls.infoDescription;

            // set plate values.
            this.picInfo.BackgroundImage = FrontPageImages.click_review;
            // The same url is both the click target and the tooltip text.
            String plateUrl = FrontPageUrls.infoPlate;
            this.urlMgr.RegisterControl(this.picInfo, plateUrl);
            this.toolTip.SetToolTip(this.picInfo, plateUrl);

            // refresh the layout.
            this.layoutMgr.SetMainPanelInfo(this.Left, this.Top, this.Width, this.Height);
            this.layoutMgr.SetDescriptionPanelInfo(this.pnlDescription.Left, this.pnlDescription.Top, this.pnlDescription.Width, this.pnlDescription.Height);
            this.layoutMgr.SetPlatePanelInfo(this.picInfo.Left, this.picInfo.Top, this.picInfo.Width, this.picInfo.Height);
            this.layoutMgr.SetLayoutScales();
        }

        /// <summary>
        /// Initializes the colors for the control.
        /// </summary>
        private void InitializeColors() {
            String colorCode = null;
            colorCode = ElvaRia.Player.Ui.Windows.Resources.FrontPagePanels.FrontPageColors.panelBorderColor;
            // A null, empty or '#'-less resource value leaves the panel with no border registered.
            if (!String.IsNullOrEmpty(colorCode) && colorCode.Contains("#")) {
                Color panelBorderColor = ColorTranslator.FromHtml(colorCode);
                this.borderMgr.RegisterControl(this, panelBorderColor);
            }
        }

        /// <summary>
        /// Releases the resources used by the <c>FrontPageInfoPanel</c> object.
        /// </summary>
        private void ReleaseResources() {
            // Each release has its own try, so a failure in one still lets the others be disposed.
            try {
                if (this.toolTip != null) this.toolTip.Dispose();
            }
            catch { }

            try {
                if (this.layoutMgr != null) this.layoutMgr.Dispose();
            }
            catch { }

            try {
                if (this.borderMgr != null) this.borderMgr.Dispose();
            }
            catch { }

            try {
                if (this.services != null) this.services.Dispose();
            }
            catch { }
        }

        /// <summary>
        /// Handles the SizeChanged event.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">A <c>EventArgs</c> object that contains the event data.</param>
        private void FrontPageInfoPanel_SizeChanged(object sender, EventArgs e) {
            // SizeChanged can arrive before the constructor has created layoutMgr, and then there
            // is nothing to scale from yet.
            if (this.layoutMgr == null) return;

            this.layoutMgr.UpdateAllPanelsDimensions(this.Left, this.Top, this.Width, this.Height);
            this.UpdatePanelDimension(this.pnlDescription, this.layoutMgr.DescriptionPanelInfo);
            this.UpdatePanelDimension(this.picInfo, this.layoutMgr.PlatePanelInfo);

            // This check comes after the first update, so it tests the description at its newly
            // scaled size. When the whole text fits, the description is sized again from
            // GetEmptyDescriptionHeight and reapplied. When an ellipsis shows, the scaled size
            // stays.
            if (!this.pnlDescription.IsEllipsisShown()) {
                Int32 panelHeight = this.pnlDescription.GetEmptyDescriptionHeight();
                this.layoutMgr.AdjustDescriptionPanelDimension(panelHeight);
                this.UpdatePanelDimension(this.pnlDescription, this.layoutMgr.DescriptionPanelInfo);
            }
        }

        /// <summary>
        /// Updates the dimension of panel.
        /// </summary>
        /// <param name="panel">The target panel.</param>
        /// <param name="panelInfo">The dimension of the panel.</param>
        private void UpdatePanelDimension(Control panel, PanelInfo panelInfo) {
            // The finally makes ResumeLayout run even if a setter throws, so the panel is never
            // left with layout suspended.
            try {
                panel.SuspendLayout();
                panel.Left = panelInfo.Left;
                panel.Top = panelInfo.Top;
                panel.Width = panelInfo.Width;
                panel.Height = panelInfo.Height;
            }
            finally {
                panel.ResumeLayout();
            }
        }

        /// <summary>
        /// Initializes the <c>IServiceProvider</c> of the control.
        /// </summary>
        /// <param name="parentProvider">The parent <c>IServiceProvider</c> object.</param>
        public void InitializeServices(IServiceProvider parentProvider) {
            // Lookups through this panel fall through to parentProvider whenever this container
            // has no entry.
            this.services = new ServiceContainer(parentProvider);
        }

        /// <summary>
        /// Releases the resources used by the <c>FrontPageInfoPanel</c> object.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing) {
            if (disposing && (this.components != null)) {
                this.components.Dispose();
            }
            ReleaseResources();
            base.Dispose(disposing);
        }

        /// <summary>
        /// Required method for Designer support.
        /// </summary>
        private void InitializeComponent() {
            this.pnlDescription = new FrontPageDescriptionPanel();
            this.picInfo = new System.Windows.Forms.PictureBox();
            ((System.ComponentModel.ISupportInitialize)(this.picInfo)).BeginInit();
            this.SuspendLayout();
            this.pnlDescription.DescriptionContent = null;
            this.pnlDescription.DescriptionTitle = null;
            this.pnlDescription.DescriptionUrl = null;
            this.pnlDescription.Location = new System.Drawing.Point(0, 0);
            this.pnlDescription.Name = "pnlDescription";
            this.pnlDescription.Size = new System.Drawing.Size(414, 430);
            this.pnlDescription.TabIndex = 0;
            this.picInfo.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.picInfo.Location = new System.Drawing.Point(415, 0);
            this.picInfo.Name = "picInfo";
            this.picInfo.Size = new System.Drawing.Size(727, 430);
            this.picInfo.TabIndex = 1;
            this.picInfo.TabStop = false;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.picInfo);
            this.Controls.Add(this.pnlDescription);
            this.Name = "FrontPageInfoPanel";
            this.Size = new System.Drawing.Size(1142, 430);
            this.SizeChanged += new System.EventHandler(this.FrontPageInfoPanel_SizeChanged);
            ((System.ComponentModel.ISupportInitialize)(this.picInfo)).EndInit();
            this.ResumeLayout(false);
        }
    }
} // end of namespace
