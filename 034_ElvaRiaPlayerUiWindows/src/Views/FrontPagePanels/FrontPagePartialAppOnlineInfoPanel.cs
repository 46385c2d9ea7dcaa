/*
 * Wraps a single core panel and keeps it sized to this control through a layout controller.
 * Construction records the core's rectangle and this control's size, then computes and applies the
 * core's dimensions once. Each later SizeChanged repeats that compute-and-apply step.
 * InitializeServices builds a service container chained to the caller's provider and passes this
 * panel down as the core's provider. Dispose releases the controller and container after the
 * designer components.
 */
using System;
using System.ComponentModel.Design;
using System.Windows.Forms;
using ElvaRia.Player.Ui.Windows.Models;
using ElvaRia.Player.Ui.Windows.ViewControllers.FrontPagePanels;
using ElvaRia.Player.Ui.Windows.ViewControllers;

namespace ElvaRia.Player.Ui.Windows.Views.FrontPagePanels
{
    public partial class FrontPagePartialAppOnlineInfoPanel : UserControl, IServiceProvider
    {
        private ServiceContainer services;
        private bool released;

        private FrontPageLayoutViewController layoutMgr;

        #region IServiceProvider Members

        object IServiceProvider.GetService(Type serviceType)
        {
            if(services != null)
                return services.GetService(serviceType);
            else
                return null;
        }

        #endregion IServiceProvider Members

        #region [ Constructor ]

        public FrontPagePartialAppOnlineInfoPanel()
        {
            InitializeComponent();
            released = false;
            
            InitializeParameters();
        }

        #endregion [ Constructor ]

        #region [ Methods ]

        private void InitializeParameters()
        {
            layoutMgr = new FrontPageLayoutViewController(this);

            layoutMgr.SetCorePanelInfo(pnlCore.Left, pnlCore.Top, pnlCore.Width, pnlCore.Height);
            layoutMgr.SetMainPanelInfo(this.Width, this.Height);

            // Runs the same update as SizeChanged straight away, so the core is fitted to the
            // current size without waiting for a first size change.
            layoutMgr.UpdateAllPanelsDimensions(this.Width, this.Height);
            UpdatePanelDimension(pnlCore, layoutMgr.CorePanelInfo);
        }

        private void ReleaseResources()
        {
            // Guards against releasing twice when Dispose is called more than once.
            if(!released)
            {
                try { if(layoutMgr != null) layoutMgr.Dispose(); }
                catch { }

                try { if(services != null) services.Dispose(); }
                catch { }

                released = true;
            }
        }

        private void FrontPagePartialAppOnlineInfoPanel_SizeChanged(object sender, EventArgs e)
        {
            if(layoutMgr == null) return;

            layoutMgr.UpdateAllPanelsDimensions(this.Width, this.Height);
            UpdatePanelDimension(pnlCore, layoutMgr.CorePanelInfo);
        }

        private void UpdatePanelDimension(Control panel, PanelInfo panelInfo)
        {
            // ResumeLayout sits in finally, so the core's layout is resumed even if one of the
            // four setters throws.
            try
            {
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

        #endregion [ Methods ]

        #region [ Public Methods ]

        public void InitializeServices(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);

            // Initialize services for all children panels
            pnlCore.InitializeServices(this);
        }

        protected override void Dispose(bool disposing)
        {
            if(disposing && (components != null))
            {
                components.Dispose();
            }

            // Runs whether or not disposing is true, after the designer components are disposed
            // and before the base class disposes the control.
            ReleaseResources();

            base.Dispose(disposing);
        }

        #endregion [ Public Methods ]
    }
}
