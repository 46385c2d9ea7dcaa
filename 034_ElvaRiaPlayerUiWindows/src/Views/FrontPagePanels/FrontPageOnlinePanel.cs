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
    using System.Threading;
    using ElvaRia.Library.Components;
    using ElvaRia.Library.Components.Controls.utilities;
    using ElvaRia.Upload.Components;

    /// <summary>
    /// The panel in the FrontPage for the online portal picture. Its link starts as
    /// FrontPageUrls.onlinePlate and is replaced by the single sign-on url once one is available.
    /// </summary>
    internal class FrontPageOnlinePanel : UserControl, IServiceProvider {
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
        /// The <c>FrontPageOnlineLayoutViewController</c> object.
        /// </summary>
        private FrontPageOnlineLayoutViewController layoutMgr;

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// The online picture.
        /// </summary>
        private PictureBox picOnline;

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
        /// Initializes the <c>FrontPageOnlinePanel</c> class.
        /// </summary>
        public FrontPageOnlinePanel() {
            this.InitializeComponent();

            // Must exist before InitializeColors, which registers the border with it.
            this.borderMgr = new ControlBorderViewController(this);
            this.InitializeColors();
            this.urlMgr = new UrlLinkedControlViewController(this);
            this.layoutMgr = new FrontPageOnlineLayoutViewController(this);

            // This default link stays in place unless LoadSsoUrl later finds a usable sign-on url.
            this.picOnline.BackgroundImage = FrontPageImages.elvaria_online_image_updated;
            this.urlMgr.RegisterControl(this.picOnline, FrontPageUrls.onlinePlate);

            // This runs in the constructor, so it records the designer size: 922x216 for both the
            // panel and the picture. Only main and plate info are recorded here, and
            // SetLayoutScales comes last.
            this.layoutMgr.SetMainPanelInfo(this.Left, this.Top, this.Width, this.Height);
            this.layoutMgr.SetPlatePanelInfo(this.picOnline.Left, this.picOnline.Top, this.picOnline.Width, this.picOnline.Height);
            this.layoutMgr.SetLayoutScales();
        }

        /// <summary>
        /// Initializes the colors for the control.
        /// </summary>
        private void InitializeColors() {
            String colorCode = null;
            colorCode = ElvaRia.Player.Ui.Windows.Resources.FrontPagePanels.FrontPageColors.panelBorderColor;
            if (!String.IsNullOrEmpty(colorCode) && colorCode.Contains("#")) {
                Color panelBorderColor = ColorTranslator.FromHtml(colorCode);
                this.borderMgr.RegisterControl(this, panelBorderColor);
            }
        }

        /// <summary>
        /// Releases the resources used by the <c>FrontPageOnlinePanel</c> object.
        /// </summary>
        private void ReleaseResources() {
            // Each release has its own try, so a failure in one still lets the others be disposed.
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
        private void FrontPageOnlinePanel_SizeChanged(object sender, EventArgs e) {
            // SizeChanged can arrive before layoutMgr exists. Only the picture follows the new
            // size.
            if (this.layoutMgr == null) return;

            this.layoutMgr.UpdateMainPanelInfo(this.Left, this.Top, this.Width, this.Height);
            this.UpdatePanelDimension(this.picOnline, layoutMgr.PlatePanelInfo);
        }

        /// <summary>
        /// Updates the dimension of panel.
        /// </summary>
        /// <param name="panel">The target panel.</param>
        /// <param name="panelInfo">The dimension of the panel.</param>
        private void UpdatePanelDimension(Control panel, ElvaRia.Player.Ui.Windows.Models.PanelInfo panelInfo) {
            // The finally makes ResumeLayout run even if a setter throws.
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
            // The container must exist before the work item starts, because LoadSsoUrl resolves
            // IOnlineInfoManager through this panel.
            this.services = new ServiceContainer(parentProvider);
            // Runs on a thread-pool thread so GetSsoUrl does not hold up the UI thread. The
            // picture keeps its default link until the work item finishes.
            ThreadPool.QueueUserWorkItem(LoadSsoUrl);
        }

        /// <summary>
        /// Loads the single sign-on url and links it to the online picture when available.
        /// </summary>
        /// <param name="state">The state object of the work item.</param>
        private void LoadSsoUrl(object state) {
            IOnlineInfoManager ssoMgr = this.GetService<IOnlineInfoManager>();
            // With no manager registered in the provider chain, the default link stays.
            if (ssoMgr == null) return;
            // Any failure keeps the default link. An exception escaping a thread-pool work item
            // would end the process.
            try {
                SsoUrl sso = ssoMgr.GetSsoUrl();
                // A null, unavailable or empty-url answer leaves the default link as it is.
                if (sso != null && sso.Available && !String.IsNullOrEmpty(sso.Url)) {
                    // Unregistering first leaves the picture bound to a single url, the sign-on
                    // one.
                    Action updateLink = () => {
                        this.urlMgr.UnregisterControl(this.picOnline);
                        this.urlMgr.RegisterControl(this.picOnline, sso.Url);
                    };
                    // picOnline and urlMgr are touched only inside the action handed to Dispatch,
                    // never directly from the worker thread.
                    UiInvokerExtension.Dispatch(updateLink);
                }
            }
            catch { }
        }

        /// <summary>
        /// Releases the resources used by the <c>FrontPageOnlinePanel</c> object.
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
            this.picOnline = new System.Windows.Forms.PictureBox();
            ((System.ComponentModel.ISupportInitialize)(this.picOnline)).BeginInit();
            this.SuspendLayout();
            this.picOnline.BackgroundImageLayout = System.Windows.Forms.ImageLayout.Stretch;
            this.picOnline.Location = new System.Drawing.Point(0, 0);
            this.picOnline.Name = "picOnline";
            this.picOnline.Size = new System.Drawing.Size(922, 216);
            this.picOnline.TabIndex = 1;
            this.picOnline.TabStop = false;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.Color.White;
            this.Controls.Add(this.picOnline);
            this.Name = "FrontPageOnlinePanel";
            this.Size = new System.Drawing.Size(922, 216);
            this.SizeChanged += new System.EventHandler(this.FrontPageOnlinePanel_SizeChanged);
            ((System.ComponentModel.ISupportInitialize)(this.picOnline)).EndInit();
            this.ResumeLayout(false);
        }
    }
} // end of namespace
