/*
 * Shows a panel with a description block on the left and an icon strip on the right, and resizes
 * both with the control. The constructor registers a border color, fills the description with
 * fixed strings and a link, and records the designer rectangles in a layout controller before
 * calling SetLayoutScales. On each SizeChanged the controller recomputes both rectangles and they
 * are applied. If the description text then fits without an ellipsis, a second pass resizes the
 * description from the height it reports and applies it again.
 */
using System;
using System.ComponentModel.Design;
using System.Drawing;
using System.Windows.Forms;
using ElvaRia.Player.Ui.Windows.Resources.FrontPagePanels;
using ElvaRia.Player.Ui.Windows.ViewControllers.FrontPagePanels;
using ElvaRia.Player.Ui.Windows.ViewControllers;

namespace ElvaRia.Player.Ui.Windows.Views.FrontPagePanels
{
    public partial class FrontPageSocialMediaPanel : UserControl, IServiceProvider
    {
        private ServiceContainer services;
        private ControlBorderViewController borderMgr;
        private FrontPageSocialMediaPanelViewController layoutMgr;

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
        public FrontPageSocialMediaPanel()
        {
            InitializeComponent();

            // Both controllers are created before the Initialize calls below, because
            // InitializeColors registers with borderMgr and InitializeLayouts feeds layoutMgr.
            borderMgr = new ControlBorderViewController(this);
            layoutMgr = new FrontPageSocialMediaPanelViewController(this);

            InitializeColors();
            InitializeDescriptionPanel();
            InitializeLayouts();
        }

        #endregion [ Constructor ]

        #region [ Methods ]
        private void InitializeColors()
        {
            string colorString = null;

            // Border color
            colorString = FrontPageColors.panelBorderColor;
            // A border is registered only for a non-empty value containing '#'; any other value
            // leaves the panel without a border color.
            if(!string.IsNullOrEmpty(colorString) &&
                colorString.Contains("#"))
            {
                Color color = ColorTranslator.FromHtml(colorString);

                borderMgr.RegisterControl(this, color);
            }
        }

        private void InitializeDescriptionPanel()
        {
            pnlDescription.DescriptionTitle = FrontPageStrings.socialMediaTitle;
            pnlDescription.DescriptionContent = FrontPageStrings.socialMediaDescription;
            pnlDescription.DescriptionUrl = FrontPageUrls.socialMedia;
        }

        private void InitializeLayouts()
        {
            // All three rectangles are recorded before SetLayoutScales, so the scales come from
            // the designer layout.
            layoutMgr.SetMainPanelInfo(this.Left, this.Top, this.Width, this.Height);

            layoutMgr.SetDescriptionPanelInfo(pnlDescription.Left, pnlDescription.Top, pnlDescription.Width, pnlDescription.Height);
            layoutMgr.SetIconPanelInfo(pnlSocialMediaIcons.Left, pnlSocialMediaIcons.Top, pnlSocialMediaIcons.Width, pnlSocialMediaIcons.Height);

            layoutMgr.SetLayoutScales();
        }

        private void ReleaseResources()
        {
            // Each release sits in its own try, so a failure in one Dispose does not stop the
            // others.
            try { if(layoutMgr != null) layoutMgr.Dispose(); }
            catch { }

            try { if(borderMgr != null) borderMgr.Dispose(); }
            catch { }

            try { if(services != null) services.Dispose(); }
            catch { }
        }

        #endregion [ Methods ]

        #region [ Public Methods ]

        public void InitializeServices(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
        }

        private void FrontPageSocialMediaPanel_SizeChanged(object sender, EventArgs e)
        {
            LayoutAllControls();
        }

        private void LayoutAllControls()
        {
            if(layoutMgr == null) return;

            // Update all panel dimension information
            layoutMgr.UpdateAllPanelsDimensions(this.Left, this.Top, this.Width, this.Height);

            ///// Update panels /////
            LayoutUtil.UpdatePanelDimension(pnlDescription, layoutMgr.DescriptionPanelInfo);
            LayoutUtil.UpdatePanelDimension(pnlSocialMediaIcons, layoutMgr.IconPanelInfo);

            // When the content is not full, the empty area should be adjusted
            if(!pnlDescription.IsEllipsisShown())
            {
                // This branch is reached only after the first update, so the ellipsis check tests
                // the description at its newly applied size; when nothing is cut off, the
                // controller recomputes the rectangle from the reported empty height and the panel
                // is placed a second time.
                int descriptionHeight = pnlDescription.GetEmptyDescriptionHeight();

                layoutMgr.AdjustDescriptionPanelDimension(descriptionHeight);

                LayoutUtil.UpdatePanelDimension(pnlDescription, layoutMgr.DescriptionPanelInfo);
            }
        }

        protected override void Dispose(bool disposing)
        {
            if(disposing && (components != null))
            {
                components.Dispose();
            }

            // Runs whether or not disposing is true, after the designer components and before base
            // disposal.
            ReleaseResources();

            base.Dispose(disposing);
        }

        #endregion [ Public Methods ]
    }
}
