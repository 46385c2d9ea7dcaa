namespace ElvaRia.Player.Ui.Windows.Views.FrontPagePanels {
    using System;
    using System.ComponentModel;
    using System.ComponentModel.Design;
    using System.Drawing;
    using System.Windows.Forms;
    using ElvaRia.Player.Ui.Windows.ViewControllers.FrontPagePanels;
    using ElvaRia.Player.Ui.Windows.Models;

    /// <summary>
    /// The front page panel holding the core panel.
    /// </summary>
    internal class FrontPagePanel : UserControl, IServiceProvider {
        /// <summary>
        /// The service object for IServiceProvider related operations.
        /// </summary>
        private ServiceContainer services;

        /// <summary>
        /// The value indicating whether resources have been released.
        /// </summary>
        private Boolean released;

        /// <summary>
        /// The <c>FrontPageLayoutViewController</c> object.
        /// </summary>
        private FrontPageLayoutViewController layoutMgr;

        /// <summary>
        /// Required designer variable.
        /// </summary>
        private System.ComponentModel.IContainer components = null;

        /// <summary>
        /// The core panel.
        /// </summary>
        private FrontPageCorePanel pnlCore;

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
        /// Initializes the <c>FrontPagePanel</c> class.
        /// </summary>
        public FrontPagePanel() {
            // Creates pnlCore, which InitializeParameters reads.
            this.InitializeComponent();
            this.released = false;
            this.InitializeParameters();
        }

        /// <summary>
        /// Intializes the parameters before rendering the control.
        /// </summary>
        private void InitializeParameters() {
            // layoutMgr is created here, so any SizeChanged raised before this point hits the null
            // guard.
            this.layoutMgr = new FrontPageLayoutViewController(this);
            // Both calls read the designer size: 817x612 for the panel and for the core at (0,0).
            this.layoutMgr.SetCorePanelInfo(this.pnlCore.Left, this.pnlCore.Top, this.pnlCore.Width, this.pnlCore.Height);
            this.layoutMgr.SetMainPanelInfo(this.Width, this.Height);

            // Applies the layout once during construction, so the core matches the panel before
            // the first resize.
            this.layoutMgr.UpdateAllPanelsDimensions(this.Width, this.Height);
            this.UpdatePanelDimension(this.pnlCore, this.layoutMgr.CorePanelInfo);
        }

        /// <summary>
        /// Releases the resources used by the <c>FrontPagePanel</c> object.
        /// </summary>
        private void ReleasResources() {
            // Dispose can run more than once. Only the first call disposes layoutMgr and services.
            if (!this.released) {
                try {
                    if (this.layoutMgr != null) this.layoutMgr.Dispose();
                }
                catch { }

                try {
                    if (this.services != null) this.services.Dispose();
                }
                catch { }
            }
            // Set whether or not the block ran, so every later call skips both disposals.
            this.released = true;
        }

        /// <summary>
        /// Handles the SizeChanged event.
        /// Applies the panel layout automatically.
        /// </summary>
        /// <param name="sender">The source of the event.</param>
        /// <param name="e">A <c>EventArgs</c> object that contains the event data.</param>
        private void FrontPagePanel_SizeChanged(object sender, EventArgs e) {
            // SizeChanged can arrive before InitializeParameters has created layoutMgr.
            if (this.layoutMgr == null) return;

            this.layoutMgr.UpdateAllPanelsDimensions(this.Width, this.Height);
            this.UpdatePanelDimension(this.pnlCore, this.layoutMgr.CorePanelInfo);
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
        /// Initializes the <c>IServiceProvider</c> of the control.
        /// </summary>
        /// <param name="parentProvider">The parent <c>IServiceProvider</c> object.</param>
        public void InitializeServices(IServiceProvider parentProvider) {
            // The own container is set first. pnlCore then gets this panel as its parent, and
            // through it the whole panel tree reaches parentProvider.
            this.services = new ServiceContainer(parentProvider);

            // initializing services of child controls.
            this.pnlCore.InitializeServices(this);
        }

        /// <summary>
        /// Releases the resources used by the <c>FrontPagePanel</c> object.
        /// </summary>
        /// <param name="disposing">true if managed resources should be disposed; otherwise, false.</param>
        protected override void Dispose(bool disposing) {
            if (disposing && (this.components != null)) {
                this.components.Dispose();
            }
            ReleasResources();
            base.Dispose(disposing);
        }

        /// <summary>
        /// Required method for Designer support.
        /// </summary>
        private void InitializeComponent() {
            this.pnlCore = new FrontPageCorePanel();
            this.SuspendLayout();
            this.pnlCore.Location = new System.Drawing.Point(0, 0);
            this.pnlCore.Name = "pnlCore";
            this.pnlCore.Size = new System.Drawing.Size(817, 612);
            this.pnlCore.TabIndex = 0;
            this.AutoScaleDimensions = new System.Drawing.SizeF(6F, 13F);
            this.AutoScaleMode = System.Windows.Forms.AutoScaleMode.Font;
            this.BackColor = System.Drawing.SystemColors.Control;
            this.Controls.Add(this.pnlCore);
            this.Name = "FrontPagePanel";
            this.Size = new System.Drawing.Size(817, 612);
            this.SizeChanged += new System.EventHandler(this.FrontPagePanel_SizeChanged);
            this.ResumeLayout(false);
        }
    }
} // end of namespace
