/*
 * Splits a core panel into an app panel at the top-left and, one gap to its right, an online panel
 * above an info panel. The Set*PanelInfo methods, SetCorePanelInfo and DefaultGapSize provide the
 * starting layout. SetLayoutScales turns that layout into widths relative to the core width less
 * the gap, the app height relative to the core height, and online and info heights relative to the
 * app height less the gap. UpdateAllPanelsDimensions applies these scales to a new core size. Each
 * private update recomputes the app size from the scales rather than reading appPanelInfo's size.
 */
using ElvaRia.Player.Ui.Windows.Models;
using System;
using System.Runtime.CompilerServices;
using System.Windows.Forms;

namespace ElvaRia.Player.Ui.Windows.ViewControllers.FrontPagePanels
{
    internal class FrontPagePartialAppOnlineInfoCoreLayoutViewController : IDisposable, IServiceProvider
    {
        #region Fields

        private bool disposed;
        private System.ComponentModel.Design.ServiceContainer services;
        /// <summary>
        /// All zero until SetLayoutScales runs; the update methods multiply by them and round down.
        /// </summary>
        private double
            appWidthScale,
            appHeightScale,
            onlineWidthScale,
            onlineHeightScaleToApp,
            infoWidthScale,
            infoHeightScaleToApp;

        private PanelInfo
            corePanelInfo,
            appPanelInfo,
            onlinePanelInfo,
            infoPanelInfo;

        /// <summary>
        /// Subtracted from the core width before every width scale, and from the app height before
        /// the online and info height scales. It should hold its final value before
        /// SetLayoutScales; changing it later mixes the new gap with scales computed under the old
        /// one.
        /// </summary>
        private int defaultGapSize;

        #endregion

        #region Properties

        public PanelInfo AppPanelInfo { get { return appPanelInfo; } }

        public PanelInfo OnlinePanelInfo { get { return onlinePanelInfo; } }

        public PanelInfo InfoPanelInfo { get { return infoPanelInfo; } }

        public int DefaultGapSize
        {
            get { return defaultGapSize; }
            // Assigns only when the value differs; nothing else reacts to the change.
            set
            {
                if (defaultGapSize != value)
                {
                    defaultGapSize = value;
                }
            }
        }

        #endregion

        #region Constructors

        public FrontPagePartialAppOnlineInfoCoreLayoutViewController(IServiceProvider parentProvider)
        {
            services = new System.ComponentModel.Design.ServiceContainer(parentProvider);
            this.corePanelInfo = new PanelInfo();
            this.onlinePanelInfo = new PanelInfo();
            this.appPanelInfo = new PanelInfo();
            this.infoPanelInfo = new PanelInfo();
        }
        #endregion

        #region Dispose

        ~FrontPagePartialAppOnlineInfoCoreLayoutViewController()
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

        /// <summary>
        /// Sets only the size and Scale; the core's Left and Top are not used.
        /// </summary>
        public void SetCorePanelInfo(int width, int height)
        {
            this.corePanelInfo.Width = width;
            this.corePanelInfo.Height = height;

            this.corePanelInfo.Scale = PanelInfo.GetScale(width, height);
        }

        /// <summary>
        /// Needs the app, online, info and core sizes and the gap already set. The online and info
        /// heights are scaled against the starting app height less the gap, not against the core
        /// height.
        /// </summary>
        public void SetLayoutScales()
        {
            this.appWidthScale = PanelInfo.GetScale(appPanelInfo.Width, corePanelInfo.Width - defaultGapSize);
            this.appHeightScale = PanelInfo.GetScale(appPanelInfo.Height, corePanelInfo.Height);

            this.onlineWidthScale = PanelInfo.GetScale(onlinePanelInfo.Width, corePanelInfo.Width - defaultGapSize);
            this.onlineHeightScaleToApp = PanelInfo.GetScale(onlinePanelInfo.Height, appPanelInfo.Height - defaultGapSize);

            this.infoWidthScale = PanelInfo.GetScale(infoPanelInfo.Width, corePanelInfo.Width - defaultGapSize);
            this.infoHeightScaleToApp = PanelInfo.GetScale(infoPanelInfo.Height, appPanelInfo.Height - defaultGapSize);
        }

        public void SetAppPanelInfo(int left, int top, int width, int height)
        {
            this.appPanelInfo.Left = left;
            this.appPanelInfo.Top = top;
            this.appPanelInfo.Width = width;
            this.appPanelInfo.Height = height;

            this.appPanelInfo.Scale = PanelInfo.GetScale(width, height);
        }

        public void SetOnlinePanelInfo(int left, int top, int width, int height)
        {
            this.onlinePanelInfo.Left = left;
            this.onlinePanelInfo.Top = top;
            this.onlinePanelInfo.Width = width;
            this.onlinePanelInfo.Height = height;

            this.onlinePanelInfo.Scale = PanelInfo.GetScale(width, height);
        }

        public void SetInfoPanelInfo(int left, int top, int width, int height)
        {
            this.infoPanelInfo.Left = left;
            this.infoPanelInfo.Top = top;
            this.infoPanelInfo.Width = width;
            this.infoPanelInfo.Height = height;

            this.infoPanelInfo.Scale = PanelInfo.GetScale(width, height);
        }

        /// <summary>
        /// The app update runs first because the online update reads appPanelInfo.Left, which the
        /// app update resets to 0.
        /// </summary>
        public void UpdateAllPanelsDimensions(int width, int height)
        {
            this.corePanelInfo.Width = width;
            this.corePanelInfo.Height = height;
            this.corePanelInfo.Scale = PanelInfo.GetScale(width, height);

            this.UpdateAppPanelInfoNotByScale(this.corePanelInfo);

            this.UpdateOnlinePanelInfoNotByScale(this.corePanelInfo);

            this.UpdateInfoPanelInfoNotByScale(this.corePanelInfo);
        }
        #endregion

        #region Private Methods

        private void UpdateAppPanelInfoNotByScale(PanelInfo corePanelInfo)
        {
            // Example: core width 1010, gap 10 and appWidthScale 0.6 give an app width of
            // Floor(600) = 600.
            int appWidth = (int)Math.Floor((corePanelInfo.Width - this.defaultGapSize) * this.appWidthScale);
            int appHeight = (int)Math.Floor(corePanelInfo.Height * this.appHeightScale);

            this.appPanelInfo.Width = appWidth;
            this.appPanelInfo.Height = appHeight;
            this.appPanelInfo.Top = 0;
            this.appPanelInfo.Left = 0;
        }

        private void UpdateOnlinePanelInfoNotByScale(PanelInfo corePanelInfo)
        {
            int appWidth = (int)Math.Floor((corePanelInfo.Width - this.defaultGapSize) * this.appWidthScale);
            int appHeight = (int)Math.Floor(corePanelInfo.Height * this.appHeightScale);
            int onlineWidth = (int)Math.Floor((corePanelInfo.Width - this.defaultGapSize) * this.onlineWidthScale);
            int onlineHeight = (int)Math.Floor((appHeight - this.defaultGapSize) * this.onlineHeightScaleToApp);

            this.onlinePanelInfo.Width = onlineWidth;
            this.onlinePanelInfo.Height = onlineHeight;
            this.onlinePanelInfo.Top = 0;
            // Continuing the example, the online panel starts at 0 + 600 + 10 = 610.
            this.onlinePanelInfo.Left = this.appPanelInfo.Left + appWidth + this.defaultGapSize;
        }

        private void UpdateInfoPanelInfoNotByScale(PanelInfo corePanelInfo)
        {
            int appWidth = (int)Math.Floor((corePanelInfo.Width - this.defaultGapSize) * this.appWidthScale);
            int appHeight = (int)Math.Floor(corePanelInfo.Height * this.appHeightScale);
            // The online height is recomputed here so the info panel can start one gap below it.
            int onlineHeight = (int)Math.Floor((appHeight - this.defaultGapSize) * this.onlineHeightScaleToApp);
            int infoWidth = (int)Math.Floor((corePanelInfo.Width - this.defaultGapSize) * this.infoWidthScale);
            int infoHeight = (int)Math.Floor((appHeight - this.defaultGapSize) * this.infoHeightScaleToApp);

            this.infoPanelInfo.Width = infoWidth;
            this.infoPanelInfo.Height = infoHeight;
            // Example: app height 410, gap 10 and online height scale 0.3 give an online height of
            // Floor(120) = 120 and an info Top of 130.
            this.infoPanelInfo.Top = onlineHeight + this.defaultGapSize;
            // Uses appWidth directly, so the info panel shares the online panel's left edge as
            // long as the app Left is 0, which the app update sets.
            this.infoPanelInfo.Left = appWidth + this.defaultGapSize;
        }

        #endregion
    }
}
