/*
 * Keeps a title panel and a description panel below it inside a main panel. On resize both are
 * stretched to the main width, and the description fills the height under the title. The
 * Set*PanelInfo methods record the starting bounds. UpdateAllPanelsDimensions changes only the
 * widths and the description height, keeping each panel's Left and Top.
 * AdjustPanelsDimensionsByTitleTextHeight resizes the title to its text and moves the description
 * to follow it, and CorePanelPadding supplies the margins.
 */
using ElvaRia.Player.Ui.Windows.Models;
using System;

namespace ElvaRia.Player.Ui.Windows.ViewControllers.FrontPagePanels
{
    internal class FrontPageDescriptionLayoutViewController : IDisposable, IServiceProvider
    {
        #region Fields

        private bool disposed;
        private System.ComponentModel.Design.ServiceContainer services;

        private PanelInfo mainPanelInfo;
        private PanelInfo titlePanelInfo, descriptionPanelInfo;

        #endregion

        #region Properties

        public PanelInfo TitlePanelInfo { get { return titlePanelInfo; } }

        public PanelInfo DescriptionPanelInfo { get { return descriptionPanelInfo; } }

        /// <summary>
        /// Starts at zero on all sides.
        /// </summary>
        public System.Windows.Forms.Padding CorePanelPadding { get; set; }

        #endregion

        #region Constructors

        public FrontPageDescriptionLayoutViewController(IServiceProvider parentProvider)
        {
            services = new System.ComponentModel.Design.ServiceContainer(parentProvider);
            this.mainPanelInfo = new PanelInfo();
            this.titlePanelInfo = new PanelInfo();
            this.descriptionPanelInfo = new PanelInfo();

            this.CorePanelPadding = new System.Windows.Forms.Padding(0, 0, 0, 0);
        }
        #endregion

        #region Dispose

        ~FrontPageDescriptionLayoutViewController()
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
            SetPanelInfo(this.mainPanelInfo, left, top, width, height);
        }

        public void SetTitlePanelInfo(int left, int top, int width, int height)
        {
            SetPanelInfo(this.titlePanelInfo, left, top, width, height);
        }

        public void SetDescriptionPanelInfo(int left, int top, int width, int height)
        {
            SetPanelInfo(this.descriptionPanelInfo, left, top, width, height);
        }

        /// <summary>
        /// Left empty; this controller sizes panels from fixed margins rather than scales.
        /// </summary>
        public void SetLayoutScales()
        {
        }

        /// <summary>
        /// The title goes first because the description height is measured from the title's Top and
        /// Height. Example: main 500x300, title Left 10, Top 5, Height 30, and padding Right 8,
        /// Bottom 4 give a title width of 482 and a description height of 261.
        /// </summary>
        public void UpdateAllPanelsDimensions(int width, int height)
        {
            this.mainPanelInfo.Width = width;
            this.mainPanelInfo.Height = height;
            this.UpdateTitlePanelInfo(this.mainPanelInfo);
            this.UpdateDescriptionPanelInfo(this.mainPanelInfo, this.titlePanelInfo);

        }

        /// <summary>
        /// Example: main height 300, padding Top 2 and Bottom 4, title Top 5 and text height 40 put
        /// the description at Top 45 with Height 294 + 2 - 45 = 251. Its bottom edge stays at 296,
        /// the main height less the bottom padding.
        /// </summary>
        public void AdjustPanelsDimensionsByTitleTextHeight(int titleTextHeight)
        {
            int height = this.mainPanelInfo.Height - CorePanelPadding.Top - CorePanelPadding.Bottom;

            this.titlePanelInfo.Height = titleTextHeight;

            this.descriptionPanelInfo.Top = this.titlePanelInfo.Top + this.titlePanelInfo.Height;
            this.descriptionPanelInfo.Height = height + this.CorePanelPadding.Top - this.descriptionPanelInfo.Top;
        }

        #endregion


        #region Private Methods

        /// <summary>
        /// Besides the bounds, stores the Scale that PanelInfo.GetScale gives for this width and
        /// height.
        /// </summary>
        private void SetPanelInfo(PanelInfo panelInfo, int left, int top, int width, int height)
        {
            panelInfo.Left = left;
            panelInfo.Top = top;
            panelInfo.Width = width;
            panelInfo.Height = height;

            panelInfo.Scale = PanelInfo.GetScale(width, height);
        }

        private void UpdateTitlePanelInfo(PanelInfo mainPanelInfo)
        {
            // Width is measured from the title's own Left, so a title inset on the left keeps that
            // inset and ends at the right padding.
            int width = mainPanelInfo.Width - titlePanelInfo.Left - CorePanelPadding.Right;

            this.titlePanelInfo.Width = width;
        }

        private void UpdateDescriptionPanelInfo(PanelInfo mainPanelInfo, PanelInfo titlePanelInfo)
        {
            int adjustedWidth, adjustedHeight;
            adjustedWidth = mainPanelInfo.Width - this.descriptionPanelInfo.Left - CorePanelPadding.Right;
            // The description fills from the title's bottom edge down to the bottom padding; its
            // Top is not changed here.
            adjustedHeight = mainPanelInfo.Height - titlePanelInfo.Top - titlePanelInfo.Height - CorePanelPadding.Bottom;

            this.descriptionPanelInfo.Width = adjustedWidth;
            this.descriptionPanelInfo.Height = adjustedHeight;
        }

        #endregion


    }

}
