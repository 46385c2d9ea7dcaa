/*
 * Hosts an app panel on the left and two panels stacked on the right, and repositions all three
 * whenever its own size changes. The constructor records the designer-time rectangles of the
 * children and of itself in a layout controller. Each SizeChanged asks that controller for new
 * rectangles and applies them one panel at a time. It also acts as a service provider:
 * InitializeServices creates a container chained to the parent and hands this panel to every child
 * as that child's parent provider.
 */
using System;
using System.ComponentModel.Design;
using System.Windows.Forms;
using ElvaRia.Player.Ui.Windows.Models;
using ElvaRia.Player.Ui.Windows.ViewControllers.FrontPagePanels;
using ElvaRia.Player.Ui.Windows.Resources.FrontPagePanels;

namespace ElvaRia.Player.Ui.Windows.Views.FrontPagePanels
{
    public partial class FrontPagePartialAppOnlineInfoCorePanel : UserControl, IServiceProvider
    {
        private ServiceContainer services;
        private bool released;
        private FrontPagePartialAppOnlineInfoCoreLayoutViewController layoutMgr;

        #region IServiceProvider Members

        /// <summary>
        /// Returns null until InitializeServices has created the container; after that, lookups not
        /// found in this container fall through to the parent provider it was built with.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if(services != null)
                return services.GetService(serviceType);
            else
                return null;
        }

        #endregion IServiceProvider Members

        #region [ Constructor ]

        public FrontPagePartialAppOnlineInfoCorePanel()
        {
            InitializeComponent();
            released = false;
            layoutMgr = new FrontPagePartialAppOnlineInfoCoreLayoutViewController(this);

            InitializeParameters();
        }

        #endregion [ Constructor ]

        #region [ Methods ]

        /// <summary>
        /// Sets the gap and every rectangle before SetLayoutScales, so the scales are computed from
        /// the designer layout; no panel is moved here, so the first placement waits for a
        /// SizeChanged.
        /// </summary>
        private void InitializeParameters()
        {
            layoutMgr.DefaultGapSize = 15;
            layoutMgr.SetAppPanelInfo(pnlApp.Left, pnlApp.Top, pnlApp.Width, pnlApp.Height);
            layoutMgr.SetOnlinePanelInfo(pnlOnline.Left, pnlOnline.Top, pnlOnline.Width, pnlOnline.Height);
            layoutMgr.SetInfoPanelInfo(pnlInfo.Left, pnlInfo.Top, pnlInfo.Width, pnlInfo.Height);
            layoutMgr.SetCorePanelInfo(this.Width, this.Height);

            layoutMgr.SetLayoutScales();
        }

        private void ReleaseResources()
        {
            // The flag stops a second call from disposing the controller and container again.
            if (!released)
            {
                try { if(layoutMgr != null) layoutMgr.Dispose(); }
                catch { }

                try { if(services != null) services.Dispose(); }
                catch { }

                released = true;
            }
        }

        private void FrontPagePartialAppOnlineInfoCorePanel_SizeChanged(object sender, EventArgs e)
        {
            if(layoutMgr == null) return;

            // Update all panel dimension information
            layoutMgr.UpdateAllPanelsDimensions(this.Width, this.Height);

            // Update panels
            UpdatePanelDimension(pnlApp, layoutMgr.AppPanelInfo);
            UpdatePanelDimension(pnlOnline, layoutMgr.OnlinePanelInfo);
            UpdatePanelDimension(pnlInfo, layoutMgr.InfoPanelInfo);
        }

        #endregion [ Methods ]

        #region [ Public Methods ]

        public void InitializeServices(IServiceProvider parentProvider)
        {
            // The container is created before the children receive this panel as their provider,
            // so a lookup routed through this panel reaches a container instead of the null branch
            // of GetService.
            this.services = new ServiceContainer(parentProvider);

            // Initialize services for all children panels
            pnlApp.InitializeServices(this);
            pnlInfo.InitializeServices(this);
            pnlOnline.InitializeServices(this);
        }

        private void FrontPagePartialAppOnlineInfoCorePanel_Load(object sender, EventArgs e)
        {
        }

        private void UpdatePanelDimension(Control panel, PanelInfo panelInfo)
        {
            try
            {
                // ResumeLayout sits in finally, so the panel's layout is resumed even if one of
                // the four setters throws.
                panel.SuspendLayout();

                panel.Left = panelInfo.Left;
                panel.Top = panelInfo.Top;
                panel.Width = panelInfo.Width;
                panel.Height = panelInfo.Height;
            }
            finally
            {
                panel.ResumeLayout();
            }
        }

        #endregion [ Public Methods ]
    }
}
