namespace ElvaRia.Player.Ui.Windows.ViewControllers.FrontPagePanels
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel.Design;
    using System.Linq;
    using System.Windows.Forms;
    using ElvaRia.Player.Ui.Windows.Models;

    /// <summary>
    /// Handles the layout of the panels and UI elements
    /// </summary>
    internal class TrainingPanelLayoutViewController : IDisposable, IServiceProvider
    {
        private bool disposed;
        private ServiceContainer services;
        private int portraitImageGap;               // the gap between each portrait
        private int imageSetAreaDescriptionGap;     // the gap between the set of images and the description area
        private double descriptionCenterScaleToCore;
        private int imageWidth;
        private int imageHeight;
        /// <summary>
        /// imageScale is used as image width per unit of height: width = height * imageScale, and
        /// height = width / imageScale.
        /// </summary>
        private double imageScale;                  // all the images in the images series will share the same scale.
        /// <summary>
        /// Treats the three images as one block edge to edge with no gap. The free area is compared
        /// against it to pick which side limits the images.
        /// </summary>
        private double imageSetScale;                // all the images
        private int imageLabelGap;
        private int labelWidth;
        private int labelHeight;
        private int portraitCount;                  // portrait count
        private double descriptionWidthScale;       // the description_width / core_panel_width; the ratio of description width to the core panel width

        /// <summary>
        /// The contextual layout for the main panel (if any exists). This determined the context for all others
        /// </summary>
        private PanelInfo mainPanelInfo;
        /// <summary>
        /// Key is the portrait index, for easier mapping
        /// </summary>
        private Dictionary<int, PanelInfo> portraitLayouts;
        private PanelInfo descriptionPanelInfo;

        #region Desctructor

        ~TrainingPanelLayoutViewController()
        {
            this.Dispose(false);
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Runs its body once. Any exception from disposing the container is swallowed, so Dispose
        /// never throws.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    this.services.Dispose();
                }
                catch { }

                this.disposed = true;
            }
        }

        #endregion

        #region IServiceProvider Members

        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }

            return null;
        }

        #endregion

        #region Properties

        public PanelInfo DescriptionPanelInfo { get { return this.descriptionPanelInfo; } }
        /// <summary>
        /// The padding offset on each side of the core panel.
        /// </summary>
        public Padding CorePanelPadding { get; set; }

        #endregion

        /// <summary>
        /// Initialise
        /// </summary>
        public TrainingPanelLayoutViewController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);

            // Init the data structures to hold layouts
            portraitCount = 3;
            this.mainPanelInfo = new PanelInfo();
            this.descriptionPanelInfo = new PanelInfo();
            this.imageSetAreaDescriptionGap = 8;
            this.descriptionCenterScaleToCore = 0.50;
            this.portraitImageGap = 0;

            // One PanelInfo per index from 0 to portraitCount - 1, so portraitCount must be set
            // first. Each is created once and changed in place by every layout pass, so references
            // returned by GetPortraitLayout stay current.
            this.portraitLayouts = new Dictionary<int, PanelInfo>();
            for (int i = 0; i < portraitCount; i++)
            {
                this.portraitLayouts.Add(i, new PanelInfo());
            }

            // Default padding. Replace it before SetLayoutScales, which folds the padding into
            // descriptionWidthScale.
            CorePanelPadding = new Padding(1, 1, 12, 9);
        }

        #region Info Registration

        /// <summary>
        /// Set info for the main panel
        /// </summary>
        public void SetMainPanelInfo(int left, int top, int width, int height)
        {
            this.SetPanelInfo(this.mainPanelInfo, left, top, width, height);
        }

        /// <summary>
        /// Set info for the description panel
        /// </summary>
        public void SetDescriptionPanelInfo(int left, int top, int width, int height)
        {
            this.SetPanelInfo(this.descriptionPanelInfo, left, top, width, height);
        }

        /// <summary>
        /// Set info for a portrait template (All portraits share the same size and proportion)
        /// </summary>
        public void SetPortraitTemplate(int imageWidth, int imageHeight, int imageLabelGap, int labelWidth, int labelHeight)
        {
            this.imageWidth = imageWidth;
            this.imageHeight = imageHeight;
            this.imageScale = PanelInfo.GetScale(imageWidth, imageHeight);
            // Counts no gap between images. portraitImageGap is 0, so this matches the row that
            // UpdatePortaitLayouts places.
            this.imageSetScale = PanelInfo.GetScale(imageWidth * this.portraitCount, imageHeight);
            this.imageLabelGap = imageLabelGap;
            this.labelWidth = labelWidth;
            this.labelHeight = labelHeight;
        }

        #endregion

        /// <summary>
        /// After all the 'initial' layout info is set, calcuation of the scales is possible.
        /// </summary>
        public void SetLayoutScales()
        {
            // Call after SetMainPanelInfo and SetDescriptionPanelInfo and before the first
            // UpdateAllPanelsDimensions. Until then descriptionWidthScale is 0 and the description
            // gets zero width. The ratio is taken against the same width
            // UpdateDescriptionPanelInfo multiplies, so the description keeps its registered share
            // when resized.
            this.descriptionWidthScale = PanelInfo.GetScale(this.descriptionPanelInfo.Width, this.mainPanelInfo.Width - this.imageSetAreaDescriptionGap - CorePanelPadding.Left - CorePanelPadding.Right);
        }

        /// <summary>
        /// Compute layout panels' dimensiones, given new width and height (the space provided)
        /// Note: because any changes of the dimension will change the actual layout (including the sizes), 
        /// it's better to call this methods before performing any layout changes.
        /// </summary>
        /// <param name="width"></param>
        /// <param name="height"></param>
        public void UpdateAllPanelsDimensions(int width, int height)
        {
            this.mainPanelInfo.Width = width;
            this.mainPanelInfo.Height = height;

            // Description first: UpdatePortaitLayouts subtracts the description width just
            // computed to find the room left for portraits.
            this.UpdateDescriptionPanelInfo(this.mainPanelInfo);
            this.UpdatePortaitLayouts(this.mainPanelInfo, this.descriptionPanelInfo);
        }

        public PanelInfo GetPortraitLayout(int portraitIndex)
        {
            // Only indices 0 to portraitCount - 1 exist; any other key throws
            // KeyNotFoundException.
            return this.portraitLayouts[portraitIndex];
        }

        public void AdjustDescriptionPanelDimension(int emptyDescriptionHeight)
        {
            AdjustDescriptionPanelDimensionByScale(emptyDescriptionHeight);
        }

        private void AdjustDescriptionPanelDimensionByScale(int emptyDescriptionHeight)
        {
            int mainPanelHeightnWithoutPadding = this.mainPanelInfo.Height - this.CorePanelPadding.Top - this.CorePanelPadding.Bottom;
            // Subtracts from the current Height, so call this once after each
            // UpdateAllPanelsDimensions. A second call shrinks the description again.
            int descriptionHeightWithoutPadding = this.descriptionPanelInfo.Height - emptyDescriptionHeight;
            
            // Example: main height 300 gives a core of 300 - 1 - 9 = 290 and a desired center of
            // 145. A description of 200 with emptyDescriptionHeight 50 is 150 high, so its top is
            // 1 + 145 - 75 = 71.
            int desiredCenter = (int)Math.Round(mainPanelHeightnWithoutPadding * this.descriptionCenterScaleToCore); // the center of description's center to the center of the core.

            int descriptionTop = CorePanelPadding.Top + desiredCenter - descriptionHeightWithoutPadding / 2;

            // Fix the description panel vertical overload
            if (descriptionTop < CorePanelPadding.Top)
                descriptionTop = CorePanelPadding.Top;

            // Fix the description panel overflowing the core area
            if (descriptionTop + descriptionHeightWithoutPadding > mainPanelHeightnWithoutPadding)
                descriptionTop = CorePanelPadding.Top;

            // When the description is taller than the core, its top stays at the top padding and
            // its bottom still reaches past the core.
            this.descriptionPanelInfo.Top = descriptionTop;
            this.descriptionPanelInfo.Height = descriptionHeightWithoutPadding;
        }

        private void AdjustDescriptionPanelDimensionByPlate(int emptyDescriptionHeight)
        {
            int mainPanelHeightnWithoutPadding = this.mainPanelInfo.Height;
            int descriptionHeightWithoutPadding = this.descriptionPanelInfo.Height - emptyDescriptionHeight;

            PanelInfo firstPortrait = this.GetFirstPortraitPanelInfo();
            int firstPortraitTop = firstPortrait.Top;

            // Centres against the full main height with no padding, but never lets the description
            // start below the first portrait's top.
            int descriptionTop = (mainPanelHeightnWithoutPadding - descriptionHeightWithoutPadding) / 2;
            if (descriptionTop > firstPortraitTop)
                descriptionTop = firstPortraitTop;

            this.descriptionPanelInfo.Top = descriptionTop;
            this.descriptionPanelInfo.Height = descriptionHeightWithoutPadding;
        }

        private PanelInfo GetFirstPortraitPanelInfo()
        {
            // The constructor always fills the dictionary with portraitCount entries, so this
            // returns a PanelInfo, not null.
            return this.portraitLayouts.FirstOrDefault().Value;
        }

        private void SetPanelInfo(PanelInfo panelInfo, int left, int top, int width, int height)
        {
            panelInfo.Left = left;
            panelInfo.Top = top;
            panelInfo.Width = width;
            panelInfo.Height = height;
        }

        private void UpdateDescriptionPanelInfo(PanelInfo mainPanelInfo)
        {
            int mainPanelWidthWithoutPadding = mainPanelInfo.Width - CorePanelPadding.Left - CorePanelPadding.Right - this.imageSetAreaDescriptionGap;
            int mainPanelHeightWithoutPadding = mainPanelInfo.Height - CorePanelPadding.Top - CorePanelPadding.Bottom;

            // Example: width 600 with padding 1 and 12 and gap 8 leaves 579. With
            // descriptionWidthScale 0.4 the description is round(231.6) = 232 wide, its Left is 1
            // + 579 - 232 + 8 = 356, and its right edge 356 + 232 = 588 = 600 - 12 meets the right
            // padding.
            int descriptionWidth = (int)Math.Round(mainPanelWidthWithoutPadding * this.descriptionWidthScale);
            int descriptionHeight = mainPanelHeightWithoutPadding;  // or scale can be used.

            // The relative coordinates inside the mainpanel
            this.descriptionPanelInfo.Left = CorePanelPadding.Left + mainPanelWidthWithoutPadding - descriptionWidth + this.imageSetAreaDescriptionGap;
            this.descriptionPanelInfo.Top = CorePanelPadding.Top;
            this.descriptionPanelInfo.Width = descriptionWidth;
            this.descriptionPanelInfo.Height = descriptionHeight;
        }

        /// <summary>
        /// Caculate the layout of the images set
        /// </summary>
        private void UpdatePortaitLayouts(PanelInfo mainPanelInfo, PanelInfo descriptionPanelInfo)
        {
            // Portraits get what remains beside the description and the gap: 600 - 1 - 12 - 8 -
            // 232 = 347 in the example above.
            int mainPanelWidthWithoutPadding = mainPanelInfo.Width - CorePanelPadding.Left - CorePanelPadding.Right - this.imageSetAreaDescriptionGap - descriptionPanelInfo.Width;
            int mainPanelHeightWithoutPadding = mainPanelInfo.Height - CorePanelPadding.Top - CorePanelPadding.Bottom;
            int availableWidth = mainPanelWidthWithoutPadding - this.portraitImageGap * (portraitCount - 1);
            // Label gap and label height are reserved below the image, so only the image part is
            // scaled.
            int availableHeight = mainPanelHeightWithoutPadding - this.imageLabelGap - this.labelHeight;

            // A larger areaScale lets each image take the full available height. Otherwise the
            // width is split three ways and the height follows from imageScale.
            double areaScale = PanelInfo.GetScale(availableWidth, availableHeight);
            // cases:
            //     1. accroding to m.height / a.width = imageScale: OK but height Alignment needed.
            //     2. according to m.width / a.height = imageScale: then width Alignment needed.

            if (areaScale > this.imageSetScale) // Case 1: height fixed, ScaleByHeight
            {
                int mainImageWidth = (int)Math.Round(availableHeight * this.imageScale, 0);
                int mainImageHeight = availableHeight;
                // Centres the row: n images plus n - 1 gaps, with half the leftover width on each
                // side. Integer division drops an odd pixel.
                int offsetX = (mainPanelWidthWithoutPadding - (mainImageWidth + this.portraitImageGap) * this.portraitCount + this.portraitImageGap) / 2;
                for (int i = 0; i < this.portraitCount; i++)
                {
                    PanelInfo p = this.portraitLayouts[i];
                    p.Width = mainImageWidth;
                    p.Height = mainImageHeight + this.imageLabelGap + this.labelHeight;
                    p.Left = CorePanelPadding.Left + offsetX + (mainImageWidth + this.portraitImageGap) * i;
                    // Centres image plus label vertically within the core height.
                    p.Top = CorePanelPadding.Top + (mainPanelHeightWithoutPadding - p.Height) / 2;
                }

                return;
            }
            else if (areaScale == this.imageSetScale)  // Case 0:
            {
                // Equal ratios: width split evenly, full available height used.
                int mainImageWidth = availableWidth / this.portraitCount;
                int mainImageHeight = availableHeight;

                int offsetX = (mainPanelWidthWithoutPadding - (mainImageWidth + this.portraitImageGap) * this.portraitCount + this.portraitImageGap) / 2;
                
                for (int i = 0; i < this.portraitCount; i++)
                {
                    PanelInfo p = this.portraitLayouts[i];
                    p.Width = mainImageWidth;
                    p.Height = mainImageHeight + this.imageLabelGap + this.labelHeight;
                    p.Left = CorePanelPadding.Left + offsetX + (mainImageWidth + this.portraitImageGap) * i;
                    p.Top = CorePanelPadding.Top + (mainPanelHeightWithoutPadding - p.Height) / 2;
                }
                
                return;
            }
            // Case 2: width fixed, by width
            int mainImageWidth_2 = availableWidth / 3;
            // Example: 347 / 3 = 115 wide. With imageScale 0.75 the height is round(153.3) = 153
            // and offsetX is (347 - 345) / 2 = 1. With label gap 4 and label height 26 the top is
            // 1 + (290 - 183) / 2 = 54.
            int mainImageHeight_2 = (int)Math.Round(mainImageWidth_2 / this.imageScale, 0);
            int offsetX_2 = (mainPanelWidthWithoutPadding - (mainImageWidth_2 + this.portraitImageGap) * this.portraitCount + this.portraitImageGap) / 2;

            for (int i = 0; i < this.portraitCount; i++)
            {
                PanelInfo p = this.portraitLayouts[i];
                p.Width = mainImageWidth_2;
                p.Height = mainImageHeight_2 + this.imageLabelGap + this.labelHeight;
                p.Left = CorePanelPadding.Left + offsetX_2 + (mainImageWidth_2 + this.portraitImageGap) * i;
                p.Top = CorePanelPadding.Top + (mainPanelHeightWithoutPadding - p.Height) / 2;
            }
        }
    }
}
