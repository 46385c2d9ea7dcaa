/*
 * Places a description panel on the left of a main panel and a plate panel to its right, keeping
 * the plate's starting Scale when the available space changes shape. The Set*PanelInfo methods
 * record starting bounds and each panel's Scale. SetLayoutScales then fixes the description's
 * share of the padded width. UpdateAllPanelsDimensions rebuilds the description first and fits the
 * plate into the width left over, so the plate depends on the new description width.
 * AdjustDescriptionPanelDimension removes unused description height and centres the result
 * vertically when it fits.
 */
#region Import Namespace

using ElvaRia.Player.Ui.Windows.Models;
using System;
using System.ComponentModel.Design;

#endregion

namespace ElvaRia.Player.Ui.Windows.ViewControllers.FrontPagePanels
{
    internal class FrontPageInfoLayoutViewController : IDisposable, IServiceProvider
    {
        #region Fields

        private bool disposed;
        private ServiceContainer services;
        /// <summary>
        /// The width scale is set only by SetLayoutScales. The centre factor 0.5 puts the
        /// description's middle halfway down the core height.
        /// </summary>
        private double descriptionWidthScale,
        descriptionCenterScaleToCore;

        private PanelInfo mainPanelInfo, descriptionPanelInfo, platePanelInfo;

        #endregion

        #region Properties

        public PanelInfo DescriptionPanelInfo { get { return descriptionPanelInfo; } }

        public PanelInfo PlatePanelInfo { get { return platePanelInfo; } }

        /// <summary>
        /// Padding(left, top, right, bottom): the default insets the core area by 6 on the left and
        /// 1 on the other sides.
        /// </summary>
        public System.Windows.Forms.Padding CorePanelPadding { get; set; }

        /// <summary>
        /// By default adds 8 above the description. It is subtracted from the core when sizing the
        /// description, and its horizontal sides are counted when placing the plate.
        /// </summary>
        public System.Windows.Forms.Padding DescriptionPanelPadding { get; set; }

        #endregion


        #region Constructors



        public FrontPageInfoLayoutViewController(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);

            descriptionCenterScaleToCore = 0.5;
            mainPanelInfo = new PanelInfo();
            descriptionPanelInfo = new PanelInfo();
            platePanelInfo = new PanelInfo();

            CorePanelPadding = new System.Windows.Forms.Padding(6, 1, 1, 1);
            DescriptionPanelPadding = new System.Windows.Forms.Padding(0, 8, 0, 0);
        }
        #endregion

        #region Dispose

        ~FrontPageInfoLayoutViewController()
        {
            this.Dispose(false);
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (disposed == false)
            {
                try { this.services.Dispose(); }
                catch { }

                disposed = true;
            }
        }

        #endregion


        #region Methods

        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
                return services.GetService(serviceType);

            return null;
        }

        public void SetMainPanelInfo(int left, int top, int width, int height)
        {
            mainPanelInfo.Left = left;
            mainPanelInfo.Top = top;
            mainPanelInfo.Width = width;
            mainPanelInfo.Height = height;

            mainPanelInfo.Scale = PanelInfo.GetScale(width, height);
        }

        public void SetDescriptionPanelInfo(int left, int top, int width, int height)
        {
            descriptionPanelInfo.Left = left;
            descriptionPanelInfo.Top = top;
            descriptionPanelInfo.Width = width;
            descriptionPanelInfo.Height = height;

            descriptionPanelInfo.Scale = PanelInfo.GetScale(width, height);
        }

        public void SetPlatePanelInfo(int left, int top, int width, int height)
        {
            platePanelInfo.Left = left;
            platePanelInfo.Top = top;
            platePanelInfo.Width = width;
            platePanelInfo.Height = height;

            // This Scale is the shape the plate keeps. Updates change the plate's bounds but never
            // this value, so it stays what SetPlatePanelInfo recorded.
            platePanelInfo.Scale = PanelInfo.GetScale(width, height);
        }

        /// <summary>
        /// The description width including its horizontal padding is compared with the core width
        /// without its horizontal padding, which matches how UpdateDescriptionPanelInfo rebuilds
        /// it.
        /// </summary>
        public void SetLayoutScales()
        {
            this.descriptionWidthScale = PanelInfo.GetScale(
                descriptionPanelInfo.Width + (DescriptionPanelPadding.Left + DescriptionPanelPadding.Right), //width
                mainPanelInfo.Width - (CorePanelPadding.Left + CorePanelPadding.Right)); //containerWidth
        }

        /// <summary>
        /// The description goes before the plate because UpdatePicturePanelInfo reads the
        /// description Width just computed.
        /// </summary>
        public void UpdateAllPanelsDimensions(
            int left, int top, int width, int height)
        {
            this.mainPanelInfo.Left = left;
            this.mainPanelInfo.Top = top;
            this.mainPanelInfo.Width = width;
            this.mainPanelInfo.Height = height;
            this.UpdateDescriptionPanelInfo(mainPanelInfo);
            this.UpdatePicturePanelInfo(mainPanelInfo, descriptionPanelInfo);
        }

        /// <summary>
        /// Example: main height 400 with padding Top and Bottom 1 gives coreHeight 398. A
        /// description of height 390 with 190 empty keeps 200, the centre is Round(199) = 199, the
        /// top is 1 + 199 - 100 = 100, and 100 + 200 fits within 398. A kept height of 397 gives
        /// top 2, but 2 + 397 = 399 does not fit, so the top falls back to 1 + 8 = 9.
        /// </summary>
        public void AdjustDescriptionPanelDimension(int emptyDescriptionHeight)
        {
            int coreHeight = this.mainPanelInfo.Height - CorePanelPadding.Top - CorePanelPadding.Bottom;
            int originalHeight = this.descriptionPanelInfo.Height - emptyDescriptionHeight;

            int originalCenter = (int)Math.Round(coreHeight * descriptionCenterScaleToCore);
            int originalTop;
            originalTop = CorePanelPadding.Top + originalCenter - originalHeight / 2;
            // Keeps a tall description from starting above the core padding.
            if (originalTop < CorePanelPadding.Top)
            {
                originalTop = CorePanelPadding.Top;
            }
            int targetTop = CorePanelPadding.Top + this.DescriptionPanelPadding.Top;
            this.descriptionPanelInfo.Top = originalTop + originalHeight <= coreHeight ? originalTop : targetTop;
            this.descriptionPanelInfo.Height = originalHeight;
        }

        #endregion


        #region Private Methods

        private void UpdateDescriptionPanelInfo(PanelInfo mainPanelInfo)
        {
            // calculate container size
            int adjustedWidth, adjustedHeight;
            adjustedWidth = mainPanelInfo.Width - CorePanelPadding.Left - CorePanelPadding.Right;
            adjustedHeight = mainPanelInfo.Height - CorePanelPadding.Top - CorePanelPadding.Bottom;

            // The width comes from PanelInfo.GetWidth on the padded core width and the recorded
            // scale; the height is the whole padded core height.
            int defaultWidth = PanelInfo.GetWidth(adjustedWidth, this.descriptionWidthScale);
            int defaultHeight = adjustedHeight;

            this.descriptionPanelInfo.Left = CorePanelPadding.Left + DescriptionPanelPadding.Left;
            this.descriptionPanelInfo.Top = CorePanelPadding.Top + DescriptionPanelPadding.Top;
            this.descriptionPanelInfo.Width = defaultWidth - this.DescriptionPanelPadding.Left - this.DescriptionPanelPadding.Right;
            this.descriptionPanelInfo.Height = defaultHeight - this.DescriptionPanelPadding.Top - this.DescriptionPanelPadding.Bottom;
        }

        private void UpdatePicturePanelInfo(PanelInfo mainPanelInfo, PanelInfo descriptionPanelInfo)
        {
            // calculate container size
            int adjustedWidth, adjustedHeight;
            // The plate gets whatever width remains after the core padding, the description and
            // the description padding.
            adjustedWidth = mainPanelInfo.Width - CorePanelPadding.Left - CorePanelPadding.Right - descriptionPanelInfo.Width - DescriptionPanelPadding.Left - DescriptionPanelPadding.Right;
            adjustedHeight = mainPanelInfo.Height - CorePanelPadding.Top - CorePanelPadding.Bottom;

            // case 1, scale > plate scale
            double currentScale = PanelInfo.GetScale(adjustedWidth, adjustedHeight);
            // When GetScale of the space exceeds the plate Scale, the plate takes the full height
            // and a width of height times Scale, pushed against the right edge. Example: height
            // 200, width 500 and Scale 1.5 give width Floor(300) = 300 and a left shift of 200.
            if (currentScale > this.platePanelInfo.Scale)
            {
                int containerHeight = adjustedHeight;
                int containerWidth = (int)Math.Floor(containerHeight * this.platePanelInfo.Scale);

                this.platePanelInfo.Left = CorePanelPadding.Left + DescriptionPanelPadding.Left + descriptionPanelInfo.Width + DescriptionPanelPadding.Right + (adjustedWidth - containerWidth);
                this.platePanelInfo.Top = CorePanelPadding.Top;
                this.platePanelInfo.Width = containerWidth;
                this.platePanelInfo.Height = containerHeight;

                return;
            }

            // This is an exact double comparison; when it holds, the plate fills the space.
            if (currentScale == this.platePanelInfo.Scale)
            {
                int containerWidth = adjustedWidth;
                int containerHeight = adjustedHeight;

                this.platePanelInfo.Left = CorePanelPadding.Left + DescriptionPanelPadding.Left + descriptionPanelInfo.Width + DescriptionPanelPadding.Right;
                this.platePanelInfo.Top = CorePanelPadding.Top;
                this.platePanelInfo.Width = containerWidth;
                this.platePanelInfo.Height = containerHeight;

                return;
            }

            // Otherwise the plate takes the full width and a height of width divided by Scale, and
            // is centred vertically. Example: width 300, height 400 and Scale 1.5 give height 200
            // and a Top of the core padding plus 100.
            int tempContainerWidth = adjustedWidth;
            int tempContainerHeight = (int)Math.Floor(tempContainerWidth / this.platePanelInfo.Scale);
            this.platePanelInfo.Left = CorePanelPadding.Left + DescriptionPanelPadding.Left + descriptionPanelInfo.Width + DescriptionPanelPadding.Right;
            this.platePanelInfo.Top = CorePanelPadding.Top + (adjustedHeight - tempContainerHeight) / 2;
            this.platePanelInfo.Width = tempContainerWidth;
            this.platePanelInfo.Height = tempContainerHeight;
        }
        #endregion


    }

}
