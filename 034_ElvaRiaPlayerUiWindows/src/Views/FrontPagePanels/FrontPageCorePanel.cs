namespace ElvaRia.Player.Ui.Windows.Views.FrontPagePanels {
    using System;
    using System.ComponentModel;
    using System.ComponentModel.Design;
    using System.Drawing;
    using System.Windows.Forms;
    using ElvaRia.Player.Ui.Windows.ViewControllers.FrontPagePanels;
    using ElvaRia.Player.Ui.Windows.Models;

    /// <summary>
    /// The core panel in the FrontPage holding the training, app, online and info panels.
    /// </summary>
    internal class FrontPageCorePanel : UserControl, IServiceProvider {
        /// <summary>
        /// The service object for IServiceProvider related operations.
        /// </summary>
        private ServiceContainer services;

        /// <summary>
        /// The value indicating whether resources have been released.
        /// </summary>
        private Boolean released;

        /// <summary>
        /// The <c>FrontPageCoreLayoutViewController</c> object.
        /// </summary>
        private FrontPageCoreLayoutViewController layoutMgr;

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// The training panel.
        /// </summary>
        private FrontPageTrainingPanel pnlTraning;

        /// <summary>
        /// The app panel.
        /// </summary>
        private FrontPageAppPanel pnlApp;

        /// <summary>
        /// The online panel.
        /// </summary>
        private FrontPageSocialMediaPanel pnlOnline;

        /// <summary>
        /// The info panel.
        /// </summary>
        private FrontPageInfoPanel pnlInfo;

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
        /// Initializes the <c>FrontPageCorePanel</c> class.
        /// </summary>
        public FrontPageCorePanel() {
            // Creates and places the four children. Each child's own constructor has already
            // captured its designer geometry before this sets their sizes.
            this.InitializeComponent();
            this.released = false;
            this.layoutMgr = new FrontPageCoreLayoutViewController(this);
            // layoutMgr must exist before InitializeParameters, which feeds it.
            this.InitializeParameters();
        }

        /// <summary>
        /// Intializes the parameters before rendering the control.
        /// </summary>
        private void InitializeParameters() {
            // Set before any panel info is recorded and before SetLayoutScales runs.
            this.layoutMgr.DefaultGapSize = 15;
            // Records the geometry set in InitializeComponent: training 816x309 at (0,0), app
            // 414x297 at (0,315), online 397x147 at (420,315) and info 397x144 at (420,468),
            // inside an 817x612 core. Only width and height are passed for the core.
            // SetLayoutScales has to come last.
            this.layoutMgr.SetTrainingPanelInfo(this.pnlTraning.Left, this.pnlTraning.Top, this.pnlTraning.Width, this.pnlTraning.Height);
            this.layoutMgr.SetAppPanelInfo(this.pnlApp.Left, this.pnlApp.Top, this.pnlApp.Width, this.pnlApp.Height);
            this.layoutMgr.SetOnlinePanelInfo(this.pnlOnline.Left, this.pnlOnline.Top, this.pnlOnline.Width, this.pnlOnline.Height);
            this.layoutMgr.SetInfoPanelInfo(this.pnlInfo.Left, this.pnlInfo.Top, this.pnlInfo.Width, this.pnlInfo.Height);
            this.layoutMgr.SetCorePanelInfo(this.Width, this.Height);
            this.layoutMgr.SetLayoutScales();
        }

        /// <summary>
        /// Releases the resources used by the <c>FrontPageCorePanel</c> object.
        /// </summary>
        private void ReleaseResources() {
            // Dispose can run more than once. The flag lets layoutMgr and services be disposed
            // only on the first call, each under its own try.
            if (!this.released) {
                try {
                    if (this.layoutMgr != null) this.layoutMgr.Dispose();
                }
                catch { }
                try {
                    if (this.services != null) this.services.Dispose();
                }
                catch { }
                this.released = true;
            }
        }

        /// <summary>
        /// Handles the Load event.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">A <c>EventArgs</c> object that contains the event data.</param>
        private void FrontPagePanel_Load(object sender, EventArgs e) {
        }

        /// <summary>
        /// Handles the SizeChanged event.
        /// Applies the panel layout automatically.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">A <c>EventArgs</c> object that contains the event data.</param>
        private void FrontPagePanel_SizeChanged(object sender, EventArgs e) {
            // SizeChanged can arrive before layoutMgr exists.
            if (this.layoutMgr == null) return;
            
            // All four rectangles are computed from the new size before any panel moves.
            this.layoutMgr.UpdateAllPanelsDimensions(this.Width, this.Height);
            this.UpdatePanelDimension(this.pnlTraning, this.layoutMgr.TrainingPanelInfo);
            this.UpdatePanelDimension(this.pnlApp, this.layoutMgr.AppPanelInfo);            
            this.UpdatePanelDimension(this.pnlOnline, this.layoutMgr.OnlinePanelInfo);
            this.UpdatePanelDimension(this.pnlInfo, this.layoutMgr.InfoPanelInfo);
        }

        /// <summary>
        /// Initializes the <c>IServiceProvider</c> of the control.
        /// </summary>
        /// <param name="parentProvider">The parent <c>IServiceProvider</c> object.</param>
        public void InitializeServices(IServiceProvider parentProvider) {
            // The own container is set first. Each child then gets this panel as its parent
            // provider, so child lookups fall through this container to parentProvider.
            this.services = new ServiceContainer(parentProvider);

            // initializing services of child controls.
            this.pnlApp.InitializeServices(this);
            this.pnlInfo.InitializeServices(this);
            this.pnlOnline.InitializeServices(this);
            this.pnlTraning.InitializeServices(this);
        }

         /// <summary>
         /// Updates the dimension of panel.
         /// </summary>
         /// <param name="panel">The target panel.</param>
         /// <param name="panelInfo">The dimension of the panel.</param>
        private void UpdatePanelDimension(Control panel, PanelInfo panelInfo) {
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
        /// Releases the resources used by the <c>FrontPageCorePanel</c> object.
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
            this.pnlInfo = new FrontPageInfoPanel();
            this.pnlOnline = new FrontPageSocialMediaPanel();
            this.pnlApp = new FrontPageAppPanel();
            this.pnlTraning = new FrontPageTrainingPanel();
            this.SuspendLayout();
            this.pnlInfo.BackColor = System.Drawing.Color.White;
            this.pnlInfo.Location = new System.Drawing.Point(420, 468);
            this.pnlInfo.Name = "pnlInfo";
            this.pnlInfo.Size = new System.Drawing.Size(397, 144);
            this.pnlInfo.TabIndex = 9;
            this.pnlOnline.BackColor = System.Drawing.Color.White;
            this.pnlOnline.Location = new System.Drawing.Point(420, 315);
            this.pnlOnline.Name = "pnlOnline";
            this.pnlOnline.Size = new System.Drawing.Size(397, 147);
            this.pnlOnline.TabIndex = 8;
            this.pnlApp.BackColor = System.Drawing.Color.White;
            this.pnlApp.Location = new System.Drawing.Point(0, 315);
            this.pnlApp.Name = "pnlApp";
            this.pnlApp.Size = new System.Drawing.Size(414, 297);
            this.pnlApp.TabIndex = 7;
            this.pnlTraning.BackColor = System.Drawing.Color.White;
            this.pnlTraning.Location = new System.Drawing.Point(0, 0);
            this.pnlTraning.Name = "pnlTraning";
            this.pnlTraning.Size = new System.Drawing.Size(816, 309);
            this.pnlTraning.TabIndex = 4;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.Controls.Add(this.pnlOnline);
            this.Controls.Add(this.pnlInfo);
            this.Controls.Add(this.pnlApp);
            this.Controls.Add(this.pnlTraning);
            this.Name = "FrontPageCorePanel";
            this.Size = new System.Drawing.Size(817, 612);
            this.Load += new System.EventHandler(this.FrontPagePanel_Load);
            this.SizeChanged += new System.EventHandler(this.FrontPagePanel_SizeChanged);
            this.ResumeLayout(false);
        }
    }
} // end of namespace
