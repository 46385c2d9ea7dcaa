namespace ElvaRia.Player.Ui.Windows.ViewControllers.FrontPagePanels
{
    using System;
    using System.ComponentModel.Design;
    using System.Drawing;
    using System.Windows.Forms;

    using Models;

    /// <summary>
    /// Класс реализует контроллер представления панелей блока ссылок в соцсети присоединения.
    /// </summary>
    internal class FrontPageSocialMediaPanelViewController :
        IDisposable, IServiceProvider
    {
        private bool disposed;

        /// <summary>
        /// The service container
        /// </summary>
        private ServiceContainer services = null;

        #region Текущие параметры

        /// <summary>
        /// Описание основной панели
        /// </summary>
        private PanelInfo mainPanelInfo = new PanelInfo();

        /// <summary>
        /// Отступ основной панели
        /// </summary>
        private Padding corePanelPadding = new Padding();

        /// <summary>
        /// Масштаб ширины для панели описания
        /// </summary>
        private double descriptionPanelWidthScale;

        /// <summary>
        /// Масштаб высоты для панели описания
        /// </summary>
        private double descriptionPanelHeightScale;

        /// <summary>
        /// Коэффициент вычисления отступа панели описания
        /// </summary>
        private double descriptionCenterScaleToCore = 0.5;

        /// <summary>
        /// Абсолютный отступ панели описания
        /// </summary>
        private Padding descriptionPanelPadding = new Padding(5, 5, 5, 5);

        /// <summary>
        /// Масштаб ширины для панели иконок
        /// </summary>
        private double iconPanelWidthScale;

        /// <summary>
        /// Масштаб высоты для панели иконок
        /// </summary>
        private double iconPanelHeightScale;

        /// <summary>
        /// Абсолютный отступ панели иконок
        /// </summary>
        private Padding iconPanelPadding = new Padding(0, 5, 5, 5);

        /// <summary>
        /// Описание параметров панели описания
        /// </summary>
        private PanelInfo descriptionPanelInfo = new PanelInfo();

        /// <summary>
        /// Описание параметров панели иконок
        /// </summary>
        private PanelInfo iconPanelInfo = new PanelInfo();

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
            // Runs at most once. An exception from disposing the container is swallowed.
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

        public PanelInfo IconPanelInfo
        {
            get {
                return this.iconPanelInfo;
            }
        }

        #endregion

        /// <summary>
        /// Инициализирует новый экземпляр класса.
        /// </summary>
        /// <param name="parentProvider">Родительский провайдер.</param>
        public FrontPageSocialMediaPanelViewController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
        }

        /// <summary>
        /// Разрушает экземпляр класса.
        /// </summary>
        ~FrontPageSocialMediaPanelViewController()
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
            LayoutUtil.SetPanelInfo(this.mainPanelInfo, left, top, width, height);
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
            LayoutUtil.SetPanelInfo(this.descriptionPanelInfo, left, top, width, height);
        }

        /// <summary>
        /// Устанавливает параметры панели иконок.
        /// </summary>
        /// <param name="left">Левая граница по отношению к родительской панели.</param>
        /// <param name="top">Верхняя граница по отношению к родительской панели.</param>
        /// <param name="width">Ширина панели.</param>
        /// <param name="height">Высота панели.</param>
        public void SetIconPanelInfo(int left, int top, int width, int height)
        {
            LayoutUtil.SetPanelInfo(this.iconPanelInfo, left, top, width, height);
        }

        /// <summary>
        /// Derives the core padding and the four scales from the design-time rectangles. Call it
        /// after SetMainPanelInfo, SetDescriptionPanelInfo and SetIconPanelInfo, and before
        /// UpdateAllPanelsDimensions. Until it runs, the scales are 0 and corePanelPadding is
        /// empty.
        /// </summary>
        public void SetLayoutScales()
        {
            // Left and Top come from the description panel, Right from the right edge of the icon
            // panel, and Bottom from the bottom of the description panel. For example, main
            // 400x100, description at (10,20) sized 250x60, and icons at (260,20) sized 120x60
            // give Left 10, Top 20, Right 400-260-120=20 and Bottom 100-20-60=20. The icon panel's
            // vertical position is not used.
            this.corePanelPadding = new Padding
            {
                Bottom = this.mainPanelInfo.Height - this.descriptionPanelInfo.Top - this.descriptionPanelInfo.Height,
                Left = this.descriptionPanelInfo.Left,
                Right = this.mainPanelInfo.Width - this.iconPanelInfo.Left - this.iconPanelInfo.Width,
                Top = this.descriptionPanelInfo.Top
            };

            Rectangle corePanelArea = this.GetCoreArea(this.mainPanelInfo);
            Rectangle paddedCorePanelArea = LayoutUtil.AddPadding(corePanelArea, this.corePanelPadding);

            // Scales are measured against the same padded core area that the update methods pass
            // to GetScaledOffsetArea, so resizing reproduces the design-time proportions.
            this.descriptionPanelHeightScale = PanelInfo.GetScale(this.descriptionPanelInfo.Height, paddedCorePanelArea.Height, 3);
            this.descriptionPanelWidthScale = PanelInfo.GetScale(this.descriptionPanelInfo.Width, paddedCorePanelArea.Width, 3);

            this.iconPanelHeightScale = PanelInfo.GetScale(this.iconPanelInfo.Height, paddedCorePanelArea.Height, 3);
            this.iconPanelWidthScale = PanelInfo.GetScale(this.iconPanelInfo.Width, paddedCorePanelArea.Width, 3);
        }

        /// <summary>
        /// Обновляет параметры всех панелей по данным основной панели.
        /// </summary>
        /// <param name="left">Левая граница основной панели.</param>
        /// <param name="top">Верхняя граница основной панели.</param>
        /// <param name="width">Ширина основной панели.</param>
        /// <param name="height">Высота основной панели.</param>
        public void UpdateAllPanelsDimensions(int left, int top, int width, int height)
        {
            this.mainPanelInfo.Left = left;
            this.mainPanelInfo.Top = top;
            this.mainPanelInfo.Width = width;
            this.mainPanelInfo.Height = height;

            // Both updates rebuild from the main panel and the stored scales. They overwrite any
            // change made by AdjustDescriptionPanelDimension, so that method has to run again
            // after each update.
            this.UpdateDescriptionPanelInfo(this.mainPanelInfo);
            this.UpdateIconPanelInfo(this.mainPanelInfo);
        }

        /// <summary>
        /// Корректирует параметры панели описания.
        /// </summary>
        /// <param name="emptyDescriptionHeight">Высота пустой области вверху панели описания.</param>
        public void AdjustDescriptionPanelDimension(int emptyDescriptionHeight)
        {
            // Half of the empty height goes above the text, rounded down. For example, 15 moves
            // Top down by 7, while Height shrinks by 15, so the bottom edge rises by 8.
            int offset = (int)Math.Floor(emptyDescriptionHeight * this.descriptionCenterScaleToCore);

            this.descriptionPanelInfo.Top += offset;
            // Repeated calls accumulate on the current values. A negative value grows the panel.
            this.descriptionPanelInfo.Height -= emptyDescriptionHeight;
        }

        /// <summary>
        /// Возвращает прямоугольную область, в которую вписана главная панель.
        /// </summary>
        /// <param name="mainPanelInfo">Описание основной панели</param>
        /// <returns>Прямоугольная область главной панели.</returns>
        private Rectangle GetCoreArea(PanelInfo mainPanelInfo)
        {
            // The origin is 0,0, so all child rectangles are relative to the main panel and its
            // Left and Top are ignored.
            int left = 0;
            int top = 0;
            int width = mainPanelInfo.Width;
            int height = mainPanelInfo.Height;

            Rectangle result = new Rectangle
            {
                Height = height,
                Width = width,
                X = left,
                Y = top
            };

            return result;
        }

        private Rectangle GetDescriptionArea(
            Rectangle corePanelArea, int widthOffset, int heightOffset)
        {            
            Rectangle result = LayoutUtil.GetScaledOffsetArea(
                corePanelArea,
                widthOffset, heightOffset,
                this.descriptionPanelWidthScale, this.descriptionPanelHeightScale);

            return result;
        }

        private Rectangle GetIconArea(
            Rectangle corePanelArea, int widthOffset, int heightOffset)
        {            
            Rectangle result = LayoutUtil.GetScaledOffsetArea(
                corePanelArea,
                widthOffset, heightOffset,
                this.iconPanelWidthScale, this.iconPanelHeightScale);

            return result;
        }

        /// <summary>
        /// Обновляет параметры панели описания.
        /// </summary>
        /// <param name="mainPanelInfo">Описание основной панели.</param>
        private void UpdateDescriptionPanelInfo(PanelInfo mainPanelInfo)
        {
            Rectangle corePanelArea = this.GetCoreArea(mainPanelInfo);
            Rectangle paddedCorePanelArea = LayoutUtil.AddPadding(corePanelArea, this.corePanelPadding);

            // Zero offsets put the description at the start of the padded core area.
            int emptyWidth = 0;
            int emptyHeight = 0;

            Rectangle descriptionArea = this.GetDescriptionArea(
                paddedCorePanelArea, emptyWidth, emptyHeight);

            Rectangle paddedDescriptionArea = LayoutUtil.AddPadding(
                descriptionArea, this.descriptionPanelPadding);

            this.descriptionPanelInfo.Left = paddedDescriptionArea.X;
            this.descriptionPanelInfo.Top = paddedDescriptionArea.Y;
            this.descriptionPanelInfo.Width = paddedDescriptionArea.Width;
            this.descriptionPanelInfo.Height = paddedDescriptionArea.Height;
        }

        /// <summary>
        /// Обновляет параметры панели иконок.
        /// </summary>
        /// <param name="mainPanelInfo">Описание основной панели.</param>
        private void UpdateIconPanelInfo(PanelInfo mainPanelInfo)
        {
            Rectangle corePanelArea = this.GetCoreArea(mainPanelInfo);
            Rectangle paddedCorePanelArea = LayoutUtil.AddPadding(corePanelArea, this.corePanelPadding);

            int emptyWidth = 0;
            int emptyHeight = 0;

            // The unpadded description area is recomputed here instead of read from
            // descriptionPanelInfo. The icon position therefore does not depend on the description
            // padding or on AdjustDescriptionPanelDimension.
            Rectangle descriptionArea = this.GetDescriptionArea(
                paddedCorePanelArea,
                emptyWidth, emptyHeight);

            // Only the horizontal offset grows. The icons sit directly to the right of the
            // description, with the same top.
            emptyWidth = emptyWidth + descriptionArea.Width;

            Rectangle iconArea = this.GetIconArea(
                paddedCorePanelArea,
                emptyWidth, emptyHeight);

            Rectangle paddedIconArea = LayoutUtil.AddPadding(iconArea, this.iconPanelPadding);

            this.iconPanelInfo.Height = paddedIconArea.Height;
            this.iconPanelInfo.Left = paddedIconArea.Left;
            this.iconPanelInfo.Top = paddedIconArea.Top;
            this.iconPanelInfo.Width = paddedIconArea.Width;
        }
    }
}
