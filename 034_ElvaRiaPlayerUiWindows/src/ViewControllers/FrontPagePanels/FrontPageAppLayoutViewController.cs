/*
 * Keeps the bounds of a main panel, a plate panel and a description panel, and recomputes the
 * plate and description bounds when the main panel is resized. The Set*PanelInfo methods record
 * the starting bounds. SetLayoutScales must follow them, because it derives the core padding and
 * the plate and description scales from those bounds. UpdateAllPanelsDimensions then places the
 * plate at the top of the padded core area and the description directly beneath it, and
 * AdjustDescriptionPanelDimension can afterwards trim unused description height. A
 * ServiceContainer chained to the parent provider is owned and disposed here.
 */
using ElvaRia.Player.Ui.Windows.Models;
using System;
using System.Drawing;

namespace ElvaRia.Player.Ui.Windows.ViewControllers.FrontPagePanels
{
    internal class FrontPageAppLayoutViewController : IDisposable, IServiceProvider
    {
        #region Fields

        private bool disposed;
        /// <summary>
        /// Built on the parent provider, so services not registered here are looked up in the
        /// parent.
        /// </summary>
        private System.ComponentModel.Design.ServiceContainer services;

        private PanelInfo mainPanelInfo;
        /// <summary>
        /// Set only by SetLayoutScales from the starting bounds; it fixes the margins around the
        /// core area at every later resize.
        /// </summary>
        private System.Windows.Forms.Padding corePanelPadding;
        /// <summary>
        /// Zero until SetLayoutScales runs; GetPlateArea multiplies the padded core size by these
        /// values and rounds down.
        /// </summary>
        private double plateWidthScale,
            plateHeightScale;
        private System.Windows.Forms.Padding platePanelPadding;

        /// <summary>
        /// Read only by AdjustDescriptionPanelDimension, where 0.5 moves the top down by half the
        /// removed height.
        /// </summary>
        private double descriptionWidthScale,
            descriptionHeightScale,
            descriptionCenterScaleToCore;
        private System.Windows.Forms.Padding descriptionPanelPadding;

        private PanelInfo descriptionPanelInfo, platePanelInfo;
        #endregion

        #region Properties

        public PanelInfo DescriptionPanelInfo { get { return descriptionPanelInfo; } }

        public PanelInfo PlatePanelInfo { get { return platePanelInfo; } }

        #endregion


        #region Constructors

        /// <summary>
        /// Only the paddings and the centre factor get values here. The scale fields stay 0, so an
        /// update before SetLayoutScales builds plate and description areas of zero width and
        /// height before their padding is applied.
        /// </summary>
        public FrontPageAppLayoutViewController(IServiceProvider parentProvider)
        {
            services = new System.ComponentModel.Design.ServiceContainer(parentProvider);
            this.mainPanelInfo = new PanelInfo();
            this.descriptionPanelInfo = new PanelInfo();
            this.platePanelInfo = new PanelInfo();

            this.descriptionCenterScaleToCore = 0.5;

            this.descriptionPanelPadding = new System.Windows.Forms.Padding(20, 0, 20, 0);
            this.platePanelPadding = new System.Windows.Forms.Padding(20, 15, 20, 15);
        }
        #endregion

        #region Dispose

        ~FrontPageAppLayoutViewController()
        {
            this.Dispose(false);
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The container is disposed once. Any exception it throws is swallowed and the flag is
        /// still set, so later calls do nothing.
        /// </summary>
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

        /// <summary>
        /// Reachable only through an IServiceProvider reference; returns null when there is no
        /// container.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
                return services.GetService(serviceType);

            return null;
        }

        public void SetMainPanelInfo(int left, int top, int width, int height)
        {
            LayoutUtil.SetPanelInfo(this.mainPanelInfo, left, top, width, height);

        }

        public void SetDescriptionPanelInfo(int left, int top, int width, int height)
        {
            LayoutUtil.SetPanelInfo(this.descriptionPanelInfo, left, top, width, height);
        }

        public void SetPlatePanelInfo(int left, int top, int width, int height)
        {
            LayoutUtil.SetPanelInfo(this.platePanelInfo, left, top, width, height);
        }

        /// <summary>
        /// The padding comes from the recorded bounds. Example: main 800x600, description at Left
        /// 40, Top 300, Width 700, Height 250, and plate Top 20 give padding Left 40, Top 20, Right
        /// 800 - 740 = 60 and Bottom 600 - 550 = 50.
        /// </summary>
        public void SetLayoutScales()
        {
            this.corePanelPadding = new System.Windows.Forms.Padding()
            {
                Bottom = mainPanelInfo.Height - (descriptionPanelInfo.Top + descriptionPanelInfo.Height),
                Left = descriptionPanelInfo.Left,
                Right = mainPanelInfo.Width - (descriptionPanelInfo.Left + descriptionPanelInfo.Width),
                Top = platePanelInfo.Top,
            };

            // Scales are measured against the same padded area the update methods rebuild from the
            // new main size, so a resize keeps these proportions.
            Rectangle coreArea = this.GetCoreArea(mainPanelInfo);
            Rectangle corePanelAreaWithInnerPadding = LayoutUtil.AddPadding(coreArea, this.corePanelPadding);

            this.plateHeightScale = PanelInfo.GetScale(this.platePanelInfo.Height, corePanelAreaWithInnerPadding.Height, 3);
            this.plateWidthScale = PanelInfo.GetScale(this.platePanelInfo.Width, corePanelAreaWithInnerPadding.Width, 3);

            this.descriptionHeightScale = PanelInfo.GetScale(this.descriptionPanelInfo.Height, corePanelAreaWithInnerPadding.Height, 3);
            this.descriptionWidthScale = PanelInfo.GetScale(this.descriptionPanelInfo.Width, corePanelAreaWithInnerPadding.Width, 3);

        }

        /// <summary>
        /// Both updates rebuild the plate area from the scales instead of reading platePanelInfo,
        /// so their order does not change the result.
        /// </summary>
        public void UpdateAllPanelsDimensions(int left, int top, int width, int height)
        {
            this.mainPanelInfo.Left = left;
            this.mainPanelInfo.Top = top;
            this.mainPanelInfo.Width = width;
            this.mainPanelInfo.Height = height;

            UpdateDescriptionPanelInfo(this.mainPanelInfo);

            UpdatePlatePanelInfo(this.mainPanelInfo);
        }

        /// <summary>
        /// Works on the current description bounds, so it belongs after UpdateAllPanelsDimensions,
        /// and each call applies it again. Example: emptyDescriptionHeight 41 gives offset
        /// Floor(20.5) = 20, so Top grows by 20 and Height shrinks by 41.
        /// </summary>
        public void AdjustDescriptionPanelDimension(int emptyDescriptionHeight)
        {
            int offset = (int)Math.Floor(emptyDescriptionHeight * this.descriptionCenterScaleToCore);
            this.descriptionPanelInfo.Top += offset;
            this.descriptionPanelInfo.Height -= emptyDescriptionHeight;
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Uses only Width and Height, and the area starts at 0,0, so every computed bound is
        /// relative to the main panel rather than to its Left and Top.
        /// </summary>
        private Rectangle GetCoreArea(PanelInfo mainPanelInfo)
        {
            int originalX = 0,
                originalY = 0;
            int originalWidth = mainPanelInfo.Width,
                originalHeight = mainPanelInfo.Height;
            Rectangle corePanelArea = new Rectangle()
            {
                Height = originalHeight,
                Width = originalWidth,
                X = originalX,
                Y = originalY
            };
            return corePanelArea;
        }

        /// <summary>
        /// The position is the core origin plus the offsets; the size is the core size times the
        /// description scales, rounded down.
        /// </summary>
        private Rectangle GetDescriptionArea(Rectangle corePanelArea, int widthOffset, int heightOffset)
        {
            int targetPositionX = corePanelArea.X + widthOffset,
                targetPositionY = corePanelArea.Y + heightOffset;

            int targetWidth = (int)Math.Floor(corePanelArea.Width * this.descriptionWidthScale),
                targetHeight = (int)Math.Floor(corePanelArea.Height * this.descriptionHeightScale);

            return new Rectangle(targetPositionX, targetPositionY, targetWidth, targetHeight);
        }

        private Rectangle GetPlateArea(Rectangle corePanelArea, int widthOffset, int heightOffset)
        {
            int targetPositionX = corePanelArea.X + widthOffset,
                targetPositionY = corePanelArea.Y + heightOffset;

            int targetWidth = (int)Math.Floor(corePanelArea.Width * this.plateWidthScale),
                targetHeight = (int)Math.Floor(corePanelArea.Height * this.plateHeightScale);

            return new Rectangle(targetPositionX, targetPositionY, targetWidth, targetHeight);
        }
        /// <summary>
        /// The description starts where the unpadded plate area ends. With a padded core height of
        /// 500 and a plate height scale of 0.2, heightOffset becomes 100.
        /// </summary>
        private void UpdateDescriptionPanelInfo(PanelInfo mainPanelInfo)
        {
            Rectangle coreArea = this.GetCoreArea(mainPanelInfo);
            Rectangle corePanelAreaWithInnerPadding = LayoutUtil.AddPadding(coreArea, this.corePanelPadding);

            int widthOffset = 0,
                heightOffset = 0;
            Rectangle _plateArea = this.GetPlateArea(corePanelAreaWithInnerPadding, widthOffset, heightOffset);
            heightOffset += _plateArea.Height;
            Rectangle descriptionArea = this.GetDescriptionArea(corePanelAreaWithInnerPadding, widthOffset, heightOffset);

            // descriptionPanelPadding (20 left and right, 0 top and bottom) goes through
            // LayoutUtil.AddPadding before the result is copied into descriptionPanelInfo.
            Rectangle innerDescriptionArea = LayoutUtil.AddPadding(descriptionArea, this.descriptionPanelPadding);

            this.descriptionPanelInfo.Left = innerDescriptionArea.X;
            this.descriptionPanelInfo.Top = innerDescriptionArea.Y;
            this.descriptionPanelInfo.Width = innerDescriptionArea.Width;
            this.descriptionPanelInfo.Height = innerDescriptionArea.Height;
        }

        /// <summary>
        /// The plate area sits at the padded core's top-left corner; platePanelPadding (20
        /// horizontal, 15 vertical) goes through AddPadding before it is copied.
        /// </summary>
        private void UpdatePlatePanelInfo(PanelInfo mainPanelInfo)
        {
            Rectangle coreArea = this.GetCoreArea(mainPanelInfo);
            Rectangle corePanelAreaWithInnerPadding = LayoutUtil.AddPadding(coreArea, this.corePanelPadding);

            int widthOffset = 0,
                heightOffset = 0;
            Rectangle plateArea = this.GetPlateArea(corePanelAreaWithInnerPadding, widthOffset, heightOffset);
            Rectangle innerPlateArea = LayoutUtil.AddPadding(plateArea, this.platePanelPadding);

            this.platePanelInfo.Height = innerPlateArea.Height;
            this.platePanelInfo.Left = innerPlateArea.X;
            this.platePanelInfo.Top = innerPlateArea.Y;
            this.platePanelInfo.Width = innerPlateArea.Width;
        }


        #endregion
    }
}
