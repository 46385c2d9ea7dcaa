/*
 * Builds one picture per configured social media URL and places the pictures in slots computed by
 * a layout controller. The constructor records this control's rectangle, counts the non-empty URLs
 * and passes that count to the controller. It then creates each picture in a fixed order with a
 * consecutive slot index. Every picture is added to iconPanels, registered with the URL
 * controller, given the URL as its tooltip and added to Controls. On SizeChanged the controller
 * recomputes the slots, and each picture in iconPanels moves to the slot that matches its list
 * position.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Drawing;
using System.Windows.Forms;
using ElvaRia.Player.Ui.Windows.Models;
using ElvaRia.Player.Ui.Windows.ViewControllers.FrontPagePanels;
using ElvaRia.Player.Ui.Windows.ViewControllers;
using ElvaRia.Player.Ui.Windows.Resources.FrontPagePanels;

namespace ElvaRia.Player.Ui.Windows.Views.FrontPagePanels
{
    public partial class FrontPageSocialMediaPanelIcons : UserControl, IServiceProvider
    {
        private ServiceContainer services;

        private FrontPageSocialMediaPanelIconsViewController layoutMgr;
        private UrlLinkedControlViewController urlMgr;
        private ToolTip toolTip;

        /// <summary>
        /// Pictures in creation order; a picture's list position equals the slot index it was
        /// created with, and SizeChanged relies on that.
        /// </summary>
        private List<PictureBox> iconPanels;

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

        public FrontPageSocialMediaPanelIcons()
        {
            InitializeComponent();

            layoutMgr = new FrontPageSocialMediaPanelIconsViewController(this);
            urlMgr = new UrlLinkedControlViewController(this);

            // Recorded before InitializeIconPanels, because each picture's initial slot is read
            // from the controller.
            layoutMgr.SetMainPanelInfo(this.Left, this.Top, this.Width, this.Height);

            toolTip = new ToolTip();
            iconPanels = new List<PictureBox>();

            InitializeIconPanels();
        }

        #endregion [ Constructor ]

        #region [ Methods ]

        private void InitializeIconPanel(int index, string name, Image image, string url)
        {
            PanelInfo panelInfo = layoutMgr.GetIconPanelInfo(index);

            PictureBox picIcon = new PictureBox
            {
                BackgroundImageLayout = ImageLayout.Stretch,
                BackgroundImage = image,
                Location = new System.Drawing.Point(panelInfo.Left, panelInfo.Top),
                Name = string.Format("pic{0}", name),
                Size = new Size(panelInfo.Width, panelInfo.Height),
                TabIndex = index,
                TabStop = false
            };

            iconPanels.Add(picIcon);

            urlMgr.RegisterControl(picIcon, url);

            // The tooltip text is the URL itself, shown when the pointer hovers over the picture.
            toolTip.SetToolTip(picIcon, url);

            this.Controls.Add(picIcon);
        }

        private void InitializeIconPanels()
        {
            // Figure out how many icons
            int iconCount = 0;
            // This count must equal the number of pictures created below, since both use the same
            // four non-empty checks.
            if(!string.IsNullOrEmpty(FrontPageUrls.socialMediaPlateFacebook)) iconCount++;
            if(!string.IsNullOrEmpty(FrontPageUrls.socialMediaPlateTwitter)) iconCount++;
            if(!string.IsNullOrEmpty(FrontPageUrls.socialMediaPlateYouTube)) iconCount++;
            if(!string.IsNullOrEmpty(FrontPageUrls.socialMediaPlateLinkedIn)) iconCount++;

            // Set before any InitializeIconPanel call, so slot positions are requested only after
            // the controller knows how many icons there are.
            layoutMgr.SetNumberOfPanels(iconCount);

            // index advances only when an icon is created, so slots stay consecutive; with only
            // the Facebook and YouTube URLs set, iconCount is 2, Facebook gets slot 0 and YouTube
            // slot 1.
            int index = 0;
            string url = null;

            #region [ Facebook ]

            url = FrontPageUrls.socialMediaPlateFacebook;
            if(!string.IsNullOrEmpty(url))
            {
                InitializeIconPanel(index, "Facebook", FrontPageImages.facebook_icon, url);

                index++;
            }

            #endregion [ Facebook ]

            #region [ Twitter ]

            url = FrontPageUrls.socialMediaPlateTwitter;
            if(!string.IsNullOrEmpty(url))
            {
                InitializeIconPanel(index, "Twitter", FrontPageImages.twitter_icon, url);

                index++;
            }

            #endregion [ Twitter ]

            #region [ YouTube ]

            url = FrontPageUrls.socialMediaPlateYouTube;
            if(!string.IsNullOrEmpty(url))
            {
                InitializeIconPanel(index, "YouTube", FrontPageImages.youtube_icon, url);

                index++;
            }

            #endregion [ YouTube ]

            #region [ LinkedIn ]

            url = FrontPageUrls.socialMediaPlateLinkedIn;
            if(!string.IsNullOrEmpty(url))
            {
                InitializeIconPanel(index, "LinkedIn", FrontPageImages.linkedin_icon, url);

                index++;
            }

            #endregion [ LinkedIn ]
        }

        private void ReleaseResources()
        {
            // Each release is isolated in its own try, so one failing Dispose does not skip the
            // rest.
            try { if(toolTip != null) toolTip.Dispose(); }
            catch { }

            try { if(urlMgr != null) urlMgr.Dispose(); }
            catch { }

            try { if(layoutMgr != null) layoutMgr.Dispose(); }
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

        private void FrontPageSocialMediaPanelIcons_SizeChanged(object sender, EventArgs e)
        {
            if(layoutMgr == null) return;
            
            layoutMgr.UpdateAllPanelsDimensions(this.Left, this.Top, this.Width, this.Height);

            // Number of icons
            int panelCount = iconPanels.Count;
            // Slot i is paired with iconPanels[i], which holds because the pictures were appended
            // in index order.
            for(int i = 0; i < panelCount; i++)
            {
                PanelInfo panelInfo = layoutMgr.GetIconPanelInfo(i);
                PictureBox picIcon = iconPanels[i];

                LayoutUtil.UpdatePanelDimension(picIcon, panelInfo);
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
