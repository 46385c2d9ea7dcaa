/*
 * Places a single front-page user control inside a container control and keeps its size matched to
 * that container. AddFrontPagePanel records the requested bounds in panelInfo, builds the panel
 * through CreatePanel and subscribes to the container's SizeChanged event. After that,
 * container_SizeChanged copies the container's width and height onto both panelInfo and the panel.
 * The panel type is picked from TrainingSectionVisible only at creation time, so that flag must be
 * set before AddFrontPagePanel. ShowPanel and HidePanel do nothing until a panel exists. Service
 * lookups from the created panel go through this controller's ServiceContainer, which falls back
 * to the parent provider.
 */
namespace ElvaRia.Player.Ui.Windows.ViewControllers
{
    using System;
    using System.ComponentModel.Design;
    using System.Windows.Forms;

    using Models;
    using Views.FrontPagePanels;

    /// <summary>
    /// Класс реализует контроллер переднего плана.
    /// </summary>
    public class FrontPageViewController :
        IDisposable, IServiceProvider
    {
        private bool disposed;

        /// <summary>
        /// The service container
        /// </summary>
        private ServiceContainer services = null;

        /// <summary>
        /// Holds the bounds given to AddFrontPagePanel; later only Width and Height are updated,
        /// from the container's size.
        /// </summary>
        private PanelInfo panelInfo = new PanelInfo();
        private UserControl panel;
        /// <summary>
        /// Defaults to true, so FrontPagePanel is created unless the flag is cleared first.
        /// </summary>
        private bool trainingSectionVisible = true;

        /// <summary>
        /// Gets or sets flag of visibility of the training section.
        /// </summary>
        public bool TrainingSectionVisible
        {
            get {
                return this.trainingSectionVisible;
            }
            set
            {
                // Only stores the value; an already created panel is neither replaced nor rebuilt.
                if (this.trainingSectionVisible != value) {
                    this.trainingSectionVisible = value;
                }
            }
        }

        #region IDisposable

        /// <summary>
        /// Releases all resources used by the instance.
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Performs additional custom processes when releasing unmanaged and optionally managed resources.
        /// </summary>
        /// <param name="disposing">
        /// true to release both unmanaged and managed resources; false to release only unmanaged resources. 
        /// </param>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {

                try
                {
                    // The same path runs from Dispose() and from the finalizer. Exceptions are
                    // swallowed and disposed is still set, so later calls skip this block.
                    this.services.Dispose();
                }
                catch { }

                this.disposed = true;
            }
        }

        #endregion

        #region IServiceProvider

        /// <summary>
        /// Returns null once services is null; otherwise the container answers and falls back to
        /// the parent provider passed to the constructor.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null) {
                return this.services.GetService(serviceType);
            } else {
                return null;
            }
        }

        #endregion

        /// <summary>
        /// Инициализирует новый экземпляр класса <see cref="FrontPageViewController"/>.
        /// </summary>
        /// <param name="parentProvider">Родительский провайдер.</param>
        public FrontPageViewController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
        }

        /// <summary>
        /// Разрушает экземпляр класса.
        /// </summary>
        ~FrontPageViewController()
        {
            this.Dispose(false);
        }

        /// <summary>
        /// Добавляет панель переднего плана.
        /// </summary>
        /// <param name="container">Контейнер.</param>
        /// <param name="top">Верхняя граница.</param>
        /// <param name="left">Левая граница.</param>
        /// <param name="width">Ширина.</param>
        /// <param name="height">Высота.</param>
        public void AddFrontPagePanel(Control container, int top, int left, int width, int height)
        {
            // The parameter order is top before left, unlike the assignment order here.
            this.panelInfo.Left = left;
            this.panelInfo.Top = top;
            this.panelInfo.Width = width;
            this.panelInfo.Height = height;
            this.panelInfo.Scale = PanelInfo.GetScale(width, height);

            // Suspending layout keeps the container from laying out again while the new control is
            // added.
            container.SuspendLayout();

            this.panel = this.CreatePanel(this.panelInfo);

            container.Controls.Add(this.panel);
            container.ResumeLayout();

            // Puts the new panel above any sibling controls already in the container.
            this.panel.BringToFront();

            // Each call adds another handler; the handler resizes only the panel currently held in
            // this.panel.
            container.SizeChanged += this.container_SizeChanged;
        }

        /// <summary>
        /// Скрывает панель.
        /// </summary>
        public void HidePanel()
        {
            if (this.panel == null) {
                return;
            }

            this.panel.Hide();
        }

        /// <summary>
        /// Показывает панель.
        /// </summary>
        public void ShowPanel()
        {
            if (this.panel == null) {
                return;
            }

            this.panel.Show();
        }

        private UserControl CreatePanel(PanelInfo panelInfo)
        {
            UserControl result = null;

            // For example, setting TrainingSectionVisible to false before this call yields a
            // FrontPagePartialAppOnlineInfoPanel instead of a FrontPagePanel.
            if (this.trainingSectionVisible) {
                FrontPagePanel frontPagePanel = new FrontPagePanel {
                    Left = panelInfo.Left,
                    Top = panelInfo.Top,
                    Width = panelInfo.Width,
                    Height = panelInfo.Height
                };

                // Passes this controller as the provider, so the panel resolves services through
                // GetService above.
                frontPagePanel.InitializeServices(this);
                result = frontPagePanel;
            } else {
                FrontPagePartialAppOnlineInfoPanel frontPagePanel =
                    new FrontPagePartialAppOnlineInfoPanel {
                    Left = panelInfo.Left,
                    Top = panelInfo.Top,
                    Width = panelInfo.Width,
                    Height = panelInfo.Height
                };

                frontPagePanel.InitializeServices(this);
                result = frontPagePanel;
            }

            return result;
        }

        private void container_SizeChanged(object sender, EventArgs e)
        {
            if (this.panel == null) {
                return;
            }

            // The sender is the container that was subscribed in AddFrontPagePanel.
            Control container = (Control)sender;
            int width = container.Width;
            int height = container.Height;

            // The panel takes the container's full size. Left and Top keep the values from
            // creation, so a nonzero offset lets the panel extend past the container's edge.
            this.panelInfo.Width = width;
            this.panelInfo.Height = height;

            // The finally block makes sure ResumeLayout is called even if setting the size throws,
            // so the panel is never left suspended.
            try
            {
                this.panel.SuspendLayout();
                this.panel.Width = width;
                this.panel.Height = height;
            }
            finally
            {
                this.panel.ResumeLayout();
            }
        }
    }
}
