/*
 * Shows a training panel with three portrait panels and a description block, and lays them out
 * again on every size change. The constructor fills each portrait from the TrainingPortaits helper
 * for the Student, Teacher and Administrator options and fills the description with fixed strings
 * and a link. It then gives a layout controller a portrait template, the description rectangle and
 * this control's rectangle before SetLayoutScales. The portraits are kept in a dictionary keyed 0
 * to 2. On SizeChanged each key is passed to the controller to get that portrait's rectangle; the
 * description is then placed and, if its text fits, resized and placed again.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Drawing;
using System.Windows.Forms;
using ElvaRia.Player.Ui.Windows.Resources.FrontPagePanels;
using ElvaRia.Player.Ui.Windows.Models;
using ElvaRia.Player.Ui.Windows.ViewControllers.FrontPagePanels;
using ElvaRia.Player.Ui.Windows.ViewControllers;

namespace ElvaRia.Player.Ui.Windows.Views.FrontPagePanels
{
    internal partial class FrontPageTrainingPanel : UserControl, IServiceProvider
    {
        private ServiceContainer services;

        private ControlBorderViewController borderMgr;

        private TrainingPanelLayoutViewController layoutMgr;

        private Dictionary<int, Control> portraitPanels;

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
        public FrontPageTrainingPanel()
        {
            InitializeComponent();

            // Created before InitializeColors, which registers this control with it.
            borderMgr = new ControlBorderViewController(this);

            InitializeColors();

            // The same four lookups are repeated for each portrait; only the option differs
            // between the three blocks.
            TrainingPortaits.PortraitOptions portraitOption;

            portraitOption = TrainingPortaits.PortraitOptions.Student;
            pnlPortrait0.PortraitImage = TrainingPortaits.GetPortraitImage(portraitOption);
            pnlPortrait0.PortraitName = TrainingPortaits.GetPortraitName(portraitOption);
            pnlPortrait0.PortraitUrl = TrainingPortaits.GetPortraitUrl(portraitOption);
            pnlPortrait0.TitleTextColor = TrainingPortaits.GetPortraitTitleTextColor(portraitOption);

            portraitOption = TrainingPortaits.PortraitOptions.Teacher;
            pnlPortrait1.PortraitImage = TrainingPortaits.GetPortraitImage(portraitOption);
            pnlPortrait1.PortraitName = TrainingPortaits.GetPortraitName(portraitOption);
            pnlPortrait1.PortraitUrl = TrainingPortaits.GetPortraitUrl(portraitOption);
            pnlPortrait1.TitleTextColor = TrainingPortaits.GetPortraitTitleTextColor(portraitOption);

            portraitOption = TrainingPortaits.PortraitOptions.Administrator;
            pnlPortrait2.PortraitImage = TrainingPortaits.GetPortraitImage(portraitOption);
            pnlPortrait2.PortraitName = TrainingPortaits.GetPortraitName(portraitOption);
            pnlPortrait2.PortraitUrl = TrainingPortaits.GetPortraitUrl(portraitOption);
            pnlPortrait2.TitleTextColor = TrainingPortaits.GetPortraitTitleTextColor(portraitOption);

            pnlDescription.DescriptionTitle = FrontPageStrings.trainingTitle;
            pnlDescription.DescriptionContent = FrontPageStrings.trainingDescription;
            pnlDescription.DescriptionUrl = FrontPageUrls.trainingDescription;

            // The template values are passed as given; the description and main rectangles come
            // from the designer layout, and all of them are set before SetLayoutScales so the
            // scales are computed from them.
            layoutMgr = new TrainingPanelLayoutViewController(this);
            layoutMgr.SetPortraitTemplate(580, 504, 3, 574, 23);
            layoutMgr.SetDescriptionPanelInfo(pnlDescription.Left, pnlDescription.Top, pnlDescription.Width, pnlDescription.Height);
            layoutMgr.SetMainPanelInfo(this.Left, this.Top, this.Width, this.Height);
            layoutMgr.SetLayoutScales();

            // Initialize 3 portrait panels
            portraitPanels = new Dictionary<int, Control>();
            // Each key must be a slot index the controller understands, since SizeChanged asks it
            // for GetPortraitLayout(key).
            portraitPanels.Add(0, pnlPortrait0);
            portraitPanels.Add(1, pnlPortrait1);
            portraitPanels.Add(2, pnlPortrait2);
        }
        #endregion [ Constructor ]

        #region [ Methods ]

        private void InitializeColors()
        {
            string colorString = null;

            // Border color
            colorString = FrontPageColors.panelBorderColor;
            // Only a non-empty value containing '#' is parsed and registered; any other value
            // leaves the panel without a border color.
            if(!string.IsNullOrEmpty(colorString) &&
                colorString.Contains("#"))
            {
                Color color = ColorTranslator.FromHtml(colorString);

                borderMgr.RegisterControl(this, color);
            }
        }

        private void ReleaseResources()
        {
            // Separate try blocks, so a throwing Dispose in one controller does not prevent the
            // others from being released.
            try { if(layoutMgr != null) layoutMgr.Dispose(); }
            catch { }

            try { if(borderMgr != null) borderMgr.Dispose(); }
            catch { }

            try { if(services != null) services.Dispose(); }
            catch { }
        }

        private void FrontPageTrainingPanel_SizeChanged(object sender, EventArgs e)
        {
            if(layoutMgr == null) return;

            // Update all panels and portraits dimensions
            layoutMgr.UpdateAllPanelsDimensions(this.Width, this.Height);

            /////// Layout for all panels  /////////

            // Update each portrait panel
            PanelInfo panelInfo;
            foreach(KeyValuePair<int, Control> pair in portraitPanels)
            {
                // Reads the rectangle for this key after the UpdateAllPanelsDimensions call above.
                panelInfo = layoutMgr.GetPortraitLayout(pair.Key);

                UpdatePanelDimension(pair.Value, panelInfo);
            }

            // Update the description panel
            UpdatePanelDimension(pnlDescription, layoutMgr.DescriptionPanelInfo);

            // When the content is not full, the empty area should be adjusted
            if(!pnlDescription.IsEllipsisShown())
            {
                // Runs after the description's first placement, so the ellipsis check reflects the
                // new size; when the text fits, the controller recomputes the rectangle from the
                // reported empty height and the panel is placed a second time.
                int descriptionHeight = pnlDescription.GetEmptyDescriptionHeight();

                layoutMgr.AdjustDescriptionPanelDimension(descriptionHeight);

                UpdatePanelDimension(pnlDescription, layoutMgr.DescriptionPanelInfo);
            }
        }

        #endregion [ Methods ]

        #region [ Public Methods ]

        public void InitializeServices(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
        }

        private void UpdatePanelDimension(Control panel, PanelInfo panelInfo)
        {
            try
            {
                // Suspends the panel's own layout while four properties change, with the resume in
                // finally so layout is never left suspended if a setter throws.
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
