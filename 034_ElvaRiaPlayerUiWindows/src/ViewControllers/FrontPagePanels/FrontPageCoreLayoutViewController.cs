/*
 * Sizes four panels inside a core area so that they keep the proportions they had when first laid
 * out. The Set methods record the core area and each panel's starting rectangle, and
 * SetLayoutScales turns them into ratios of panel size to core size less the gap; the online and
 * info heights are instead measured against the app height. UpdateAllPanelsDimensions applies
 * those ratios to a new core size: training on top, app below it on the left, online and info
 * stacked to its right. SetLayoutScales must run after every Set call and after DefaultGapSize is
 * set; if it never runs, every ratio stays zero and each panel gets zero width and height.
 */
using System;
using System.ComponentModel.Design;
using ElvaRia.Player.Ui.Windows.Models;

namespace ElvaRia.Player.Ui.Windows.ViewControllers.FrontPagePanels {
    internal class FrontPageCoreLayoutViewController : IDisposable, IServiceProvider {
        private bool disposed;
        /// <summary>
        /// Child service container chained to the parent provider passed to the constructor; it is
        /// the only resource Dispose releases.
        /// </summary>
        private ServiceContainer services;

        /// <summary>
        /// Ratios filled by SetLayoutScales and read by the resize methods; each is rounded to one
        /// decimal digit, so a recorded 290 out of 590 pixels (0.4915) is stored as 0.5.
        /// </summary>
        private double trainingWidthScale;
        private double trainingHeightScale;
        private double appWidthScale;
        private double appHeightScale;
        private double onlineWidthScale;
        /// <summary>
        /// These two heights are measured against the app panel's height less the gap, not against
        /// the core area, so the online and info panels grow and shrink with the app panel.
        /// </summary>
        private double onlineHeightScaleToApp;
        private double infoWidthScale;
        private double infoHeightScaleToApp;

        /// <summary>
        /// Core area plus the four panel rectangles; the public properties return these same
        /// instances, so callers see each resize without fetching them again.
        /// </summary>
        private PanelInfo corePanelInfo;
        private PanelInfo trainingPanelInfo;
        private PanelInfo appPanelInfo;
        private PanelInfo onlinePanelInfo;
        private PanelInfo infoPanelInfo;

        /// <summary>
        /// Pixel spacing between stacked or side-by-side panels; it enters both the recorded ratios
        /// and each resize, so changing it between SetLayoutScales and a resize shifts the results.
        /// </summary>
        private int defaultGapSize;

        public void Dispose() {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Disposes the service container once; the disposed flag turns later calls into no-ops,
        /// and any exception from the container is swallowed.
        /// </summary>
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

        public PanelInfo TrainingPanelInfo {
            get { return this.trainingPanelInfo; }
        }

        public PanelInfo AppPanelInfo {
            get { return this.appPanelInfo; }
        }

        public PanelInfo OnlinePanelInfo {
            get { return this.onlinePanelInfo; }
        }

        public PanelInfo InfoPanelInfo {
            get { return this.infoPanelInfo; }
        }

        public int DefaultGapSize {
            get { return defaultGapSize; }
            set {
                if (this.defaultGapSize != value)
                    this.defaultGapSize = value;
            }
        }

        /// <summary>
        /// Creates empty panel rectangles so that later setters and resizes can write into them
        /// directly; all sizes stay zero until the Set methods run.
        /// </summary>
        public FrontPageCoreLayoutViewController(IServiceProvider parentProvider) {
            services = new ServiceContainer(parentProvider);

            corePanelInfo = new PanelInfo();
            trainingPanelInfo = new PanelInfo();
            onlinePanelInfo = new PanelInfo();
            appPanelInfo = new PanelInfo();
            infoPanelInfo = new PanelInfo();
        }

        ~FrontPageCoreLayoutViewController() {
            Dispose(false);
        }

        public void SetCorePanelInfo(int width, int height) {
            corePanelInfo.Width = width;
            corePanelInfo.Height = height;
            corePanelInfo.Scale = PanelInfo.GetScale(width, height);
        }

        /// <summary>
        /// Each denominator is the core width or height less the gap (the training width uses the
        /// full core width), so the core size must exceed the gap, and the app height must exceed
        /// it too, or the ratio becomes infinite, NaN or negative.
        /// </summary>
        public void SetLayoutScales() {
            // Example with a core of 800 by 600 and a gap of 10: a training panel of 800 by 290
            // gives a width ratio of 800/800 = 1.0 and a height ratio of 290/590, rounded to 0.5.
            trainingWidthScale = PanelInfo.GetScale(trainingPanelInfo.Width, corePanelInfo.Width);
            trainingHeightScale = PanelInfo.GetScale(trainingPanelInfo.Height, corePanelInfo.Height - defaultGapSize);

            appWidthScale = PanelInfo.GetScale(appPanelInfo.Width, corePanelInfo.Width - defaultGapSize);
            appHeightScale = PanelInfo.GetScale(appPanelInfo.Height, corePanelInfo.Height - defaultGapSize);

            onlineWidthScale = PanelInfo.GetScale(onlinePanelInfo.Width, corePanelInfo.Width - defaultGapSize);
            onlineHeightScaleToApp = PanelInfo.GetScale(onlinePanelInfo.Height, appPanelInfo.Height - defaultGapSize);

            infoWidthScale = PanelInfo.GetScale(infoPanelInfo.Width, corePanelInfo.Width - defaultGapSize);
            infoHeightScaleToApp = PanelInfo.GetScale(infoPanelInfo.Height, appPanelInfo.Height - defaultGapSize);
        }

        /// <summary>
        /// Records the training panel's starting rectangle; SetLayoutScales reads only its Width
        /// and Height, and a resize recomputes Left and Top itself.
        /// </summary>
        public void SetTrainingPanelInfo(int left, int top, int width, int height) {
            trainingPanelInfo.Left = left;
            trainingPanelInfo.Top = top;
            trainingPanelInfo.Width = width;
            trainingPanelInfo.Height = height;
            trainingPanelInfo.Scale = PanelInfo.GetScale(width, height);
        }

        /// <summary>
        /// Records the app panel's starting rectangle; its Height is also the reference for the
        /// online and info height ratios.
        /// </summary>
        public void SetAppPanelInfo(int left, int top, int width, int height) {
            appPanelInfo.Left = left;
            appPanelInfo.Top = top;
            appPanelInfo.Width = width;
            appPanelInfo.Height = height;
            appPanelInfo.Scale = PanelInfo.GetScale(width, height);
        }

        public void SetOnlinePanelInfo(int left, int top, int width, int height) {
            onlinePanelInfo.Left = left;
            onlinePanelInfo.Top = top;
            onlinePanelInfo.Width = width;
            onlinePanelInfo.Height = height;
            onlinePanelInfo.Scale = PanelInfo.GetScale(width, height);
        }

        public void SetInfoPanelInfo(int left, int top, int width, int height) {
            infoPanelInfo.Left = left;
            infoPanelInfo.Top = top;
            infoPanelInfo.Width = width;
            infoPanelInfo.Height = height;
            infoPanelInfo.Scale = PanelInfo.GetScale(width, height);
        }

        /// <summary>
        /// Continuing the example, a new core of 1000 by 810 gives the training panel 1000 × 1.0 =
        /// 1000 wide and (810 − 10) × 0.5 = 400 high.
        /// </summary>
        public void UpdateAllPanelsDimensions(int width, int height) {
            corePanelInfo.Width = width;
            corePanelInfo.Height = height;
            corePanelInfo.Scale = PanelInfo.GetScale(width, height);

            // The app panel is updated before the online panel because the online panel reads the
            // app panel's Left; for the other sizes, the online and info methods recompute the
            // training and app values with the same formulas instead of reading the updated
            // fields.
            UpdateTrainingPanelInfoNotByScale(corePanelInfo);
            UpdateAppPanelInfoNotByScale(corePanelInfo);
            UpdateOnlinePanelInfoNotByScale(corePanelInfo);
            UpdateInfoPanelInfoNotByScale(corePanelInfo);
        }

        // ------------------ OLD CODE ---------------------
        private void UpdateTrainingPanelInfo(PanelInfo corePanelInfo) {
            int maxWidth = corePanelInfo.Width;
            int maxHeight = (corePanelInfo.Height - defaultGapSize) / 2;

            double maxScale = PanelInfo.GetScale(maxWidth, maxHeight);

            if (maxScale > trainingPanelInfo.Scale) {
                trainingPanelInfo.Width = (int)(maxHeight * trainingPanelInfo.Scale);
                trainingPanelInfo.Height = maxHeight;
                trainingPanelInfo.Left = (maxWidth - trainingPanelInfo.Width) / 2;
                trainingPanelInfo.Top = 0;
            } else if (maxScale == trainingPanelInfo.Scale) {
                trainingPanelInfo.Width = maxWidth;
                trainingPanelInfo.Height = maxHeight;
                trainingPanelInfo.Left = 0;
                trainingPanelInfo.Top = 0;
            } else {
                trainingPanelInfo.Width = maxWidth;
                trainingPanelInfo.Height = (int)(maxWidth / trainingPanelInfo.Scale);
                trainingPanelInfo.Left = 0;
                trainingPanelInfo.Top = maxHeight - trainingPanelInfo.Height;
            }
        }

        private void UpdateTrainingPanelInfoNotByScale(PanelInfo corePanelInfo) {
            // Math.Floor rounds each size down, so a panel never comes out larger than its ratio
            // times the available length.
            int panelWidth = (int)Math.Floor(corePanelInfo.Width * trainingWidthScale);
            int panelHeight = (int)Math.Floor((corePanelInfo.Height - defaultGapSize) * trainingHeightScale);

            trainingPanelInfo.Width = panelWidth;
            trainingPanelInfo.Height = panelHeight;
            trainingPanelInfo.Top = 0;
            trainingPanelInfo.Left = 0;
        }

        private void UpdateAppPanelInfo(PanelInfo corePanelInfo) {
            int maxWidth = (corePanelInfo.Width - defaultGapSize) / 2;
            int maxHeight = (corePanelInfo.Height - defaultGapSize) / 2;
            double maxScale = PanelInfo.GetScale(maxWidth, maxHeight);

            if (maxScale > appPanelInfo.Scale) {
                appPanelInfo.Width = (int)(maxHeight * appPanelInfo.Scale);
                appPanelInfo.Height = maxHeight;
                appPanelInfo.Left = maxWidth - appPanelInfo.Width;
                appPanelInfo.Top = maxHeight + defaultGapSize;
            } else if (maxScale == appPanelInfo.Scale) {
                appPanelInfo.Width = maxWidth;
                appPanelInfo.Height = maxHeight;
                appPanelInfo.Left = 0;
                appPanelInfo.Top = maxHeight + defaultGapSize;
            } else {
                appPanelInfo.Width = maxWidth;
                appPanelInfo.Height = (int)(maxWidth / appPanelInfo.Scale);
                appPanelInfo.Left = 0;
                appPanelInfo.Top = maxHeight + defaultGapSize;
            }
        }

        private void UpdateAppPanelInfoNotByScale(PanelInfo corePanelInfo) {
            // Recomputes the training height with the same formula as the training update, so the
            // app panel starts exactly one gap below it.
            int trainingHeight = (int)Math.Floor((corePanelInfo.Height - defaultGapSize) * trainingHeightScale);

            int panelWidth = (int)Math.Floor((corePanelInfo.Width - defaultGapSize) * appWidthScale);
            int panelHeight = (int)Math.Floor((corePanelInfo.Height - defaultGapSize) * appHeightScale);

            appPanelInfo.Width = panelWidth;
            appPanelInfo.Height = panelHeight;
            appPanelInfo.Top = trainingHeight + defaultGapSize;
            appPanelInfo.Left = 0;
        }

        private void UpdateOnlinePanelInfo(PanelInfo corePanelInfo) {
            int maxWidth = (corePanelInfo.Width - defaultGapSize) / 2;
            int maxHeight = (corePanelInfo.Height - defaultGapSize) / 2;
            int maxThirdHeight = (maxHeight - defaultGapSize) / 2;
            double maxScale = PanelInfo.GetScale(maxWidth, maxThirdHeight);

            if (maxScale > onlinePanelInfo.Scale) {
                onlinePanelInfo.Width = (int)(maxThirdHeight * onlinePanelInfo.Scale);
                onlinePanelInfo.Height = maxThirdHeight;
                onlinePanelInfo.Left = maxWidth + defaultGapSize + (maxWidth - onlinePanelInfo.Width);
                onlinePanelInfo.Top = maxHeight + defaultGapSize;
            } else if (maxScale == onlinePanelInfo.Scale) {
                onlinePanelInfo.Width = maxWidth;
                onlinePanelInfo.Height = maxThirdHeight;
                onlinePanelInfo.Left = maxWidth + defaultGapSize;
                onlinePanelInfo.Top = maxHeight + defaultGapSize;
            } else if (maxScale < onlinePanelInfo.Scale) {
                onlinePanelInfo.Width = maxWidth;
                onlinePanelInfo.Height = (int)(maxWidth / onlinePanelInfo.Scale);
                onlinePanelInfo.Left = maxWidth + defaultGapSize;
                onlinePanelInfo.Top = maxHeight + defaultGapSize;
            }
        }

        private void UpdateOnlinePanelInfoNotByScale(PanelInfo corePanelInfo) {
            int trainingHeight = (int)Math.Floor((corePanelInfo.Height - defaultGapSize) * trainingHeightScale);
            int appPanelWidth = (int)Math.Floor((corePanelInfo.Width - defaultGapSize) * appWidthScale);
            int appPanelHeight = (int)Math.Floor((corePanelInfo.Height - defaultGapSize) * appHeightScale);

            // Width is a share of the core width less the gap; height is a share of the app
            // panel's new height less the gap.
            int panelWidth = (int)Math.Floor((corePanelInfo.Width - defaultGapSize) * onlineWidthScale);
            int panelHeight = (int)Math.Floor((appPanelHeight - defaultGapSize) * onlineHeightScaleToApp);

            onlinePanelInfo.Width = panelWidth;
            onlinePanelInfo.Height = panelHeight;
            onlinePanelInfo.Top = trainingHeight + defaultGapSize;
            // Placed one gap to the right of the app panel, with its top level with the app
            // panel's top.
            onlinePanelInfo.Left = appPanelInfo.Left + appPanelWidth + defaultGapSize;
        }

        private void UpdateInfoPanelInfo(PanelInfo corePanelInfo) {
            int maxWidth = (corePanelInfo.Width - defaultGapSize) / 2;
            int maxHeight = (corePanelInfo.Height - defaultGapSize) / 2;
            int maxThirdHeight = (maxHeight - defaultGapSize) / 2;
            double maxScale = PanelInfo.GetScale(maxWidth, maxThirdHeight);

            if (maxScale > infoPanelInfo.Scale) {
                infoPanelInfo.Width = (int)(maxThirdHeight * infoPanelInfo.Scale);
                infoPanelInfo.Height = maxThirdHeight;
                infoPanelInfo.Left = maxWidth + defaultGapSize + (maxWidth - infoPanelInfo.Width);
                infoPanelInfo.Top = maxHeight + defaultGapSize + (maxThirdHeight + defaultGapSize);
            } else if (maxScale == infoPanelInfo.Scale) {
                infoPanelInfo.Width = maxWidth;
                infoPanelInfo.Height = maxThirdHeight;
                infoPanelInfo.Left = maxWidth + defaultGapSize;
                infoPanelInfo.Top = maxHeight + defaultGapSize + (maxThirdHeight + defaultGapSize);
            } else {
                infoPanelInfo.Width = maxWidth;
                infoPanelInfo.Height = (int)(maxWidth / infoPanelInfo.Scale);
                infoPanelInfo.Left = maxWidth + defaultGapSize;
                infoPanelInfo.Top = maxHeight + defaultGapSize + (appPanelInfo.Height - infoPanelInfo.Height);
            }
        }

        private void UpdateInfoPanelInfoNotByScale(PanelInfo corePanelInfo) {
            // Recomputes the training, app and online sizes with the formulas used above, so the
            // info panel can be placed below the online panel without depending on update order.
            int trainingHeight = (int)Math.Floor((corePanelInfo.Height - defaultGapSize) * trainingHeightScale);
            int appPanelWidth = (int)Math.Floor((corePanelInfo.Width - defaultGapSize) * appWidthScale);
            int appPanelHeight = (int)Math.Floor((corePanelInfo.Height - defaultGapSize) * appHeightScale);
            int onlinePanelHeight = (int)Math.Floor((appPanelHeight - defaultGapSize) * onlineHeightScaleToApp);

            int panelWidth = (int)Math.Floor((corePanelInfo.Width - defaultGapSize) * infoWidthScale);
            int panelHeight = (int)Math.Floor((appPanelHeight - defaultGapSize) * infoHeightScaleToApp);

            infoPanelInfo.Width = panelWidth;
            infoPanelInfo.Height = panelHeight;
            // Stacks the info panel one gap below the online panel: training height, gap, online
            // height, gap. With a training height of 400, a gap of 10 and an online height of 150,
            // Top is 570.
            infoPanelInfo.Top = trainingHeight + defaultGapSize + onlinePanelHeight + defaultGapSize;
            // Left is the app width plus the gap, which matches the online panel's Left because
            // the app panel's Left is always set to zero.
            infoPanelInfo.Left = appPanelWidth + defaultGapSize;
        }
    }
}
