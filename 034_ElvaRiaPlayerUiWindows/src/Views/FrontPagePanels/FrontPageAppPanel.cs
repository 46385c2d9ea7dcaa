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
    using ElvaRia.Library.Components;

    /// <summary>
    /// The panel in the FrontPage for displaying ElvaRia Application information.
    /// </summary>
    internal class FrontPageAppPanel : UserControl, IServiceProvider {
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
        /// The <c>FrontPageAppLayoutViewController</c> object.
        /// </summary>
        private FrontPageAppLayoutViewController layoutMgr;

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
        /// The plate picture.
        /// </summary>
        private PictureBox picPlate;

        /// <summary>
        /// Returns the service object of the specified type.
        /// </summary>
        /// <param name="serviceType">An object that specifies the type of service object to get</param>
        /// <returns>A service object of type serviceType.-or- null if there is no service object of type serviceType</returns>
        object IServiceProvider.GetService(Type serviceType) {
            // Until InitializeServices has run there is no container, so every lookup returns null
            // instead of throwing.
            return (services == null) ? null : services.GetService(serviceType);
        }

        /// <summary>
        /// Initializes the <c>FrontPageAppPanel</c> class.
        /// </summary>
        public FrontPageAppPanel() {
            // Creates picPlate and pnlDescription, which every later step reads, so it has to stay
            // first.
            this.InitializeComponent();

            // Must exist before InitializeColors, which registers the border with it.
            this.borderMgr = new ControlBorderViewController(this);
            this.InitializeColors();

            this.urlMgr = new UrlLinkedControlViewController(this);
            this.layoutMgr = new FrontPageAppLayoutViewController(this);
            this.toolTip = new ToolTip();

            // set descrition values.
            this.pnlDescription.DescriptionTitle = FrontPageStrings.appTitle;
            this.pnlDescription.DescriptionContent = FrontPageStrings.appDescription;
            this.pnlDescription.DescriptionUrl = FrontPageUrls.appDescription;
            this.pnlDescription.TitleTextAlignment = ContentAlignment.MiddleCenter;
            this.pnlDescription.DescriptionTextAlignment = ContentAlignment.MiddleCenter;

            // set plate values.
            this.picPlate.BackgroundImage = FrontPageImages.app_icons;
            // The same url is both the click target and the tooltip text, so the tooltip shows
            // where a click goes.
            String plateUrl = FrontPageUrls.appPlate;
            this.urlMgr.RegisterControl(this.picPlate, plateUrl);
            this.toolTip.SetToolTip(this.picPlate, plateUrl);

            // refresh the layout.
            this.layoutMgr.SetMainPanelInfo(this.Left, this.Top, this.Width, this.Height);
            this.layoutMgr.SetDescriptionPanelInfo(this.pnlDescription.Left, this.pnlDescription.Top, this.pnlDescription.Width, this.pnlDescription.Height);
            this.layoutMgr.SetPlatePanelInfo(this.picPlate.Left, this.picPlate.Top, this.picPlate.Width, this.picPlate.Height);
            this.layoutMgr.SetLayoutScales();
        }

        /// <summary>
        /// Initializes the colors for the control.
        /// </summary>
        private void InitializeColors() {
            String colorCode = null;
            colorCode = ElvaRia.Player.Ui.Windows.Resources.FrontPagePanels.FrontPageColors.panelBorderColor;
            // A null, empty or '#'-less resource value leaves the panel with no border registered.
            // Only codes containing '#' reach FromHtml.
            if (!String.IsNullOrEmpty(colorCode) && colorCode.Contains("#")) {
                Color panelBorderColor = ColorTranslator.FromHtml(colorCode);
                this.borderMgr.RegisterControl(this, panelBorderColor);
            }
        }

        /// <summary>
        /// Releases the resources used by the <c>FrontPageAppPanel</c> object.
        /// </summary>
        private void ReleaseResources() {
            // Each release has its own try, so a failure in one still lets the others be disposed.
            // The services container goes last.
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
        /// Applies the panel layout automatically.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">A <c>EventArgs</c> object that contains the event data.</param>
        private void FrontPageAppPanel_SizeChanged(object sender, EventArgs e) {
            // SizeChanged can arrive before the constructor has created layoutMgr, and then there
            // is nothing to scale from yet.
            if (this.layoutMgr == null) return;
            
            // Every child rectangle is computed from the new size before any child is moved, so
            // both children come from the same pass.
            this.layoutMgr.UpdateAllPanelsDimensions(this.Left, this.Top, this.Width, this.Height);

            LayoutUtil.UpdatePanelDimension(this.picPlate, this.layoutMgr.PlatePanelInfo);
            LayoutUtil.UpdatePanelDimension(this.pnlDescription, this.layoutMgr.DescriptionPanelInfo);
        }

        /// <summary>
        /// Initializes the <c>IServiceProvider</c> of the control.
        /// </summary>
        /// <param name="parentProvider">The parent <c>IServiceProvider</c> object.</param>
        public void InitializeServices(IServiceProvider parentProvider) {
            this.services = new ServiceContainer(parentProvider);
        }

        /// <summary>
        /// Releases the resources used by the <c>FrontPageAppPanel</c> object.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing) {
            if (disposing && (this.components != null)) {
                this.components.Dispose();
            }
            // Runs before base.Dispose, which disposes the child controls.
            ReleaseResources();
            base.Dispose(disposing);
        }

        /// <summary>
        /// Required method for Designer support.
        /// </summary>
        private void InitializeComponent() {
            this.picPlate = new System.Windows.Forms.PictureBox();
            this.pnlDescription = new FrontPageDescriptionPanel();
            ((System.ComponentModel.ISupportInitialize)(this.picPlate)).BeginInit();
            this.SuspendLayout();
            this.picPlate.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Zoom;
            this.picPlate.Location = new System.Drawing.Point(3, 3);
            this.picPlate.Name = "picPlate";
            this.picPlate.Size = new System.Drawing.Size(528, 341);
            this.picPlate.SizeMode = System.Windows.Forms.PictureBoxSizeMode.Zoom;
            this.picPlate.TabIndex = 1;
            this.picPlate.TabStop = false;
            this.pnlDescription.CorePanelPadding = new System.Windows.Forms.Padding(0);
            this.pnlDescription.DescriptionContent = null;
            this.pnlDescription.DescriptionTextAlignment = System.Drawing.ContentAlignment.TopLeft;
            this.pnlDescription.DescriptionTitle = null;
            this.pnlDescription.DescriptionUrl = null;
            this.pnlDescription.Location = new System.Drawing.Point(0, 340);
            this.pnlDescription.Name = "pnlDescription";
            this.pnlDescription.Size = new System.Drawing.Size(531, 174);
            this.pnlDescription.TabIndex = 0;
            this.pnlDescription.TitleTextAlignment = System.Drawing.ContentAlignment.BottomLeft;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.pnlDescription);
            this.Controls.Add(this.picPlate);
            this.Name = "FrontPageAppPanel";
            this.Size = new System.Drawing.Size(534, 528);
            this.SizeChanged += new System.EventHandler(this.FrontPageAppPanel_SizeChanged);
            ((System.ComponentModel.ISupportInitialize)(this.picPlate)).EndInit();
            this.ResumeLayout(false);
        }
    }
} // end of namespace
