/*
 * Fits the core panel into the main area while keeping the width-to-height ratio recorded for the
 * core panel. SetCorePanelInfo must run first to record that ratio. Each UpdateAllPanelsDimensions
 * call then subtracts CorePanelPadding from the new main size and resizes the core panel to fill
 * the remaining width or height. A resize never rewrites the core panel's Scale, so repeated
 * resizes do not drift.
 */
using System;
using System.ComponentModel.Design;
using ElvaRia.Player.Ui.Windows.Models;
using System.Windows.Forms;

namespace ElvaRia.Player.Ui.Windows.ViewControllers.FrontPagePanels {
    internal class FrontPageLayoutViewController : IDisposable, IServiceProvider {

        private bool disposed;
        private ServiceContainer services;

        /// <summary>
        /// Last main area size passed in; UpdateCorePanelInfo reads only its Width and Height.
        /// </summary>
        private PanelInfo mainPanelInfo;
        private PanelInfo corePanelInfo;

        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing) {
            if (!disposed) {
                try {
                    services.Dispose();
                } catch {
                }
                disposed = true;
            }
        }

        object IServiceProvider.GetService(Type serviceType) {
            if (services != null)
                return services.GetService(serviceType);
            return null;
        }

        public PanelInfo CorePanelInfo {
            get { return this.corePanelInfo; }
        }

        public Padding CorePanelPadding { get; set; }

        public FrontPageLayoutViewController(IServiceProvider parentProvider) {
            services = new ServiceContainer(parentProvider);

            mainPanelInfo = new PanelInfo();
            corePanelInfo = new PanelInfo();

            // Default margins around the core panel (left 15, top 19, right 15, bottom 2); callers
            // may replace them before the next resize.
            CorePanelPadding = new Padding(15, 19, 15, 2);
        }

        ~FrontPageLayoutViewController() {
            Dispose(false);
        }

        public void SetMainPanelInfo(int width, int height) {
            mainPanelInfo.Width = width;
            mainPanelInfo.Height = height;

            mainPanelInfo.Scale = PanelInfo.GetScale(width, height);
        }

        public void SetCorePanelInfo(int left, int top, int width, int height) {
            corePanelInfo.Left = left;
            corePanelInfo.Top = top;
            corePanelInfo.Width = width;
            corePanelInfo.Height = height;

            corePanelInfo.Scale = PanelInfo.GetScale(width, height);
        }

        public void UpdateAllPanelsDimensions(int width, int height) {
            mainPanelInfo.Width = width;
            mainPanelInfo.Height = height;
            mainPanelInfo.Scale = PanelInfo.GetScale(width, height);

            UpdateCorePanelInfo(mainPanelInfo);
        }

        // ------------------ OLD CODE ---------------------
        private void UpdateCorePanelInfo(PanelInfo mainPanelInfo) {
            int maxWidth = mainPanelInfo.Width - CorePanelPadding.Left - CorePanelPadding.Right;
            int maxHeight = mainPanelInfo.Height - CorePanelPadding.Top - CorePanelPadding.Bottom;
            // Both ratios are rounded to one decimal digit, so an area whose ratio rounds to the
            // core's takes the equality branch, and the core fills the whole padded area even when
            // the exact ratios differ slightly.
            double maxScale = PanelInfo.GetScale(maxWidth, maxHeight);

            if (maxScale > corePanelInfo.Scale) {
                // Area wider than the ratio: the core uses the full height and is aligned to the
                // left padding, not centred horizontally.
                int width = (int) Math.Round(maxHeight * corePanelInfo.Scale, 0);
                int height = maxHeight;

                corePanelInfo.Width = width;
                corePanelInfo.Height = height;
                corePanelInfo.Left = CorePanelPadding.Left;
                corePanelInfo.Top = CorePanelPadding.Top;
            } else if (maxScale == corePanelInfo.Scale) {
                int width = maxWidth;
                int height = maxHeight;

                corePanelInfo.Width = width;
                corePanelInfo.Height = height;
                corePanelInfo.Left = CorePanelPadding.Left;
                corePanelInfo.Top = CorePanelPadding.Top;
            } else {
                int width = maxWidth;
                // Area taller than the ratio: the core uses the full width and is centred
                // vertically. Example: a main area of 1030 by 721 leaves 1000 by 700 (ratio 1.4);
                // with a core ratio of 1.8 the height is round(555.6) = 556, and Top is 19 + (700
                // − 556) / 2 = 91.
                int height = (int) Math.Round(maxWidth / corePanelInfo.Scale, 0);

                corePanelInfo.Width = width;
                corePanelInfo.Height = height;
                corePanelInfo.Left = CorePanelPadding.Left;
                corePanelInfo.Top = CorePanelPadding.Top + (maxHeight - height) / 2;
            }
        }

        private void UpdateCorePanelInfoNotByScale(PanelInfo mainPanelInfo) {
            int width = mainPanelInfo.Width - CorePanelPadding.Left - CorePanelPadding.Right;
            int height = mainPanelInfo.Height - CorePanelPadding.Top - CorePanelPadding.Bottom;

            this.corePanelInfo.Width = width;
            this.corePanelInfo.Height = height;
            this.corePanelInfo.Left = CorePanelPadding.Left;
            this.corePanelInfo.Top = CorePanelPadding.Top;
        }
    }
}
