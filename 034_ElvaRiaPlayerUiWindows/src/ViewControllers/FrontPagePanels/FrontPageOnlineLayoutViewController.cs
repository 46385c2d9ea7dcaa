namespace ElvaRia.Player.Ui.Windows.ViewControllers.FrontPagePanels
{
    using System;
    using System.ComponentModel.Design;
    using System.Windows.Forms;

    using Models;

    /// <summary>
    /// Класс реализует контроллер макета участка с текстом.
    /// </summary>
    internal class FrontPageOnlineLayoutViewController :
        IDisposable, IServiceProvider
    {
        private bool disposed;

        /// <summary>
        /// The service container
        /// </summary>
        private ServiceContainer services = null;

        #region Текущие параметры

        /// <summary>
        /// Масштаб относительный ширины описания 
        /// </summary>
        private double descriptionWidthScale;

        /// <summary>
        /// Описание основной панели
        /// </summary>
        private PanelInfo mainPanelInfo = new PanelInfo();

        /// <summary>
        /// Описание панели описания
        /// </summary>
        private PanelInfo descriptionPanelInfo = new PanelInfo();

        /// <summary>
        /// Описание панели иллюстрации
        /// </summary>
        private PanelInfo platePanelInfo = new PanelInfo();

        #endregion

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
                    this.services.Dispose();
                }
                catch { }

                this.disposed = true;
            }
        }

        #endregion

        #region IServiceProvider

        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null) {
                return this.services.GetService(serviceType);
            } else {
                return null;
            }
        }

        #endregion

        #region Свойства

        /// <summary>
        /// Gets the description panel information.
        /// </summary>
        /// <value>The description panel information.</value>
        public PanelInfo DescriptionPanelInfo
        {
            get {
                return this.descriptionPanelInfo;
            }
        }

        public PanelInfo PlatePanelInfo
        {
            get {
                return this.platePanelInfo;
            }
        }

        public Padding CorePanelPadding { get; set; }

        #endregion

        /// <summary>
        /// Инициализирует новый экземпляр класса.
        /// </summary>
        /// <param name="parentProvider">Родительский провайдер.</param>
        public FrontPageOnlineLayoutViewController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            // Default inner margins around the description and picture. SetLayoutScales and the
            // updates all subtract these values.
            this.CorePanelPadding = new Padding(12, 18, 12, 1);
        }

        /// <summary>
        /// Разрушает экземпляр класса.
        /// </summary>
        ~FrontPageOnlineLayoutViewController()
        {
            this.Dispose(false);
        }

        /// <summary>
        /// Устанавливает параметры основной панели.
        /// </summary>
        /// <param name="left">Левая граница по отношению к родительской панели.</param>
        /// <param name="top">Верхняя граница по отношению к родительской панели.</param>
        /// <param name="width">Ширина панели.</param>
        /// <param name="height">Высота панели.</param>
        public void SetMainPanelInfo(int left, int top, int width, int height)
        {
            this.mainPanelInfo.Left = left;
            this.mainPanelInfo.Top = top;
            this.mainPanelInfo.Width = width;
            this.mainPanelInfo.Height = height;
            // Scale is stored only here. UpdateMainPanelInfo changes the size without refreshing
            // it.
            this.mainPanelInfo.Scale = PanelInfo.GetScale(width, height);
        }

        /// <summary>
        /// Устанавливает параметры панели описания.
        /// </summary>
        /// <param name="left">Левая граница по отношению к родительской панели.</param>
        /// <param name="top">Верхняя граница по отношению к родительской панели.</param>
        /// <param name="width">Ширина панели.</param>
        /// <param name="height">Высота панели.</param>
        public void SetDescriptionPanelInfo(int left, int top, int width, int height)
        {
            this.descriptionPanelInfo.Left = left;
            this.descriptionPanelInfo.Top = top;
            this.descriptionPanelInfo.Width = width;
            this.descriptionPanelInfo.Height = height;
            this.descriptionPanelInfo.Scale = PanelInfo.GetScale(width, height);
        }

        /// <summary>
        /// Устанавливает параметры панели иллюстрации.
        /// </summary>
        /// <param name="left">Левая граница по отношению к родительской панели.</param>
        /// <param name="top">Верхняя граница по отношению к родительской панели.</param>
        /// <param name="width">Ширина панели.</param>
        /// <param name="height">Высота панели.</param>
        public void SetPlatePanelInfo(int left, int top, int width, int height)
        {
            this.platePanelInfo.Left = left;
            this.platePanelInfo.Top = top;
            this.platePanelInfo.Width = width;
            this.platePanelInfo.Height = height;
            // The plate's Scale is its width-to-height ratio. Updates never change it, so the
            // picture keeps its design-time proportions through every resize.
            this.platePanelInfo.Scale = PanelInfo.GetScale(width, height);
        }

        /// <summary>
        /// (Пере)устанавливает относительные масштабные коэффициенты макетов описания и иллюстрации.
        /// </summary>
        public void SetLayoutScales()
        {
            // The description width is stored as a fraction of the inner width. For example, main
            // width 600 minus 12+12 leaves 576, and a description 288 wide gives 0.5. Call after
            // SetMainPanelInfo and SetDescriptionPanelInfo. Until then the scale is 0, which makes
            // the description zero width.
            this.descriptionWidthScale = PanelInfo.GetScale(
                this.descriptionPanelInfo.Width,
                this.mainPanelInfo.Width - this.CorePanelPadding.Left - this.CorePanelPadding.Right);
        }

        /// <summary>
        /// Обновляет информацию о параметрах главной панели.
        /// </summary>
        /// <param name="left">Левая граница панели по отношению к родителю.</param>
        /// <param name="top">Верхняя граница панели по отношению к родителю.</param>
        /// <param name="width">Ширина панели.</param>
        /// <param name="height">Высота панели.</param>
        public void UpdateMainPanelInfo(int left, int top, int width, int height)
        {
            this.mainPanelInfo.Left = left;
            this.mainPanelInfo.Top = top;
            this.mainPanelInfo.Width = width;
            this.mainPanelInfo.Height = height;

            // The description must be updated first, because the picture placement reads its new
            // width.
            this.UpdateDescriptionPanelInfo(this.mainPanelInfo);
            this.UpdatePicturePanelInfo(this.mainPanelInfo, this.descriptionPanelInfo);
        }

        /// <summary>
        /// Обновляет информацию об описании.
        /// </summary>
        /// <param name="mainPanelInfo">Параметры главной панели.</param>
        private void UpdateDescriptionPanelInfo(PanelInfo mainPanelInfo)
        {
            int descriptionWidth = mainPanelInfo.Width - this.CorePanelPadding.Left - this.CorePanelPadding.Right;
            int descriptionHeight = mainPanelInfo.Height - this.CorePanelPadding.Top - this.CorePanelPadding.Bottom;

            // For example, inner width 576 at scale 0.5 gives 288. Rounding can differ by one
            // pixel from the design value.
            int width = (int)Math.Round(descriptionWidth * this.descriptionWidthScale);
            // The description always takes the full inner height.
            int height = descriptionHeight;

            this.descriptionPanelInfo.Left = this.CorePanelPadding.Left;
            this.descriptionPanelInfo.Top = this.CorePanelPadding.Top;
            this.descriptionPanelInfo.Width = width;
            this.descriptionPanelInfo.Height = height;
        }

        /// <summary>
        /// Обновляет информацию об иллюстрации.
        /// </summary>
        private void UpdatePicturePanelInfo(
            PanelInfo mainPanelInfo, PanelInfo descriptionPanelInfo)
        {
            int descriptionWidth = mainPanelInfo.Width - 
                this.CorePanelPadding.Left - this.CorePanelPadding.Right - descriptionPanelInfo.Width;

            int descriptionHeight = mainPanelInfo.Height - 
                this.CorePanelPadding.Top - this.CorePanelPadding.Bottom;

            double descriptionScale = PanelInfo.GetScale(descriptionWidth, descriptionHeight);
            // The free area is relatively wider than the plate, so the plate fills the height and
            // is centred horizontally. For example, area 300x150 and plate ratio 1.5 give width
            // floor(150*1.5)=225 and an offset of (300-225)/2=37.
            if (descriptionScale > this.platePanelInfo.Scale)
            {
                int positionWidth = (int)Math.Floor(descriptionHeight * this.platePanelInfo.Scale);
                int positionHeight = descriptionHeight;

                // Integer division puts any odd leftover pixel on the right.
                this.platePanelInfo.Left = this.CorePanelPadding.Left + descriptionPanelInfo.Width + (descriptionWidth - positionWidth) / 2;
                this.platePanelInfo.Top = this.CorePanelPadding.Top;
                this.platePanelInfo.Width = positionWidth;
                this.platePanelInfo.Height = positionHeight;
            }
            else if (descriptionScale == this.platePanelInfo.Scale)
            {
                // The ratios match exactly, so the plate fills the free area.
                int positionWidth = descriptionWidth;
                int positionHeight = descriptionHeight;

                this.platePanelInfo.Left = this.CorePanelPadding.Left + descriptionPanelInfo.Width;
                this.platePanelInfo.Top = this.CorePanelPadding.Top;
                this.platePanelInfo.Width = positionWidth;
                this.platePanelInfo.Height = positionHeight;
            }
            else
            {
                // The free area is relatively taller, so the plate fills the width and is centred
                // vertically. For example, area 200x200 and ratio 1.5 give height
                // floor(200/1.5)=133 and a top offset of (200-133)/2=33.
                int positionWidth = descriptionWidth;
                int positionHeight = (int)Math.Floor(descriptionWidth / this.platePanelInfo.Scale);

                this.platePanelInfo.Left = this.CorePanelPadding.Left + descriptionPanelInfo.Width;
                this.platePanelInfo.Top = this.CorePanelPadding.Top + (descriptionHeight - positionHeight) / 2;
                this.platePanelInfo.Width = positionWidth;
                this.platePanelInfo.Height = positionHeight;
            }
        }
    }
}
