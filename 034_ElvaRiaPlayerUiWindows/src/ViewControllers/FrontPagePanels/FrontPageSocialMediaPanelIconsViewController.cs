namespace ElvaRia.Player.Ui.Windows.ViewControllers.FrontPagePanels
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel.Design;
    using System.Drawing;
    using System.Windows.Forms;

    using Models;

    /// <summary>
    /// Класс реализует контроллер представления панелей с иконками.
    /// </summary>
    internal class FrontPageSocialMediaPanelIconsViewController :
        IDisposable, IServiceProvider
    {
        /// <summary>
        /// Set once the container has been disposed, so repeated Dispose calls do nothing.
        /// </summary>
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
        private Padding corePanelPadding = new Padding(6);
        
        /// <summary>
        /// Масштаб для изображения иконок
        /// </summary>
        private double iconImageScale = 1.0;
        
        /// <summary>
        /// Относительный отступ иконок
        /// </summary>
        private Padding iconPanelPadding = new Padding(3, 3, 3, 3);
        
        /// <summary>
        /// Массив параметров панелей иконок
        /// </summary>
        private List<PanelInfo> iconPanelsInfo = new List<PanelInfo>();

        #endregion

        #region IDisposable

        /// <summary>
        /// Releases all resources used by the instance.
        /// </summary>
        public void Dispose()
        {
            this.Dispose(true);
            // After an explicit Dispose the finalizer has nothing left to do, so it is suppressed.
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

                // Any exception from disposing the container is swallowed, so disposal cannot
                // throw from here.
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

        /// <summary>
        /// Инициализирует новый экземпляр класса.
        /// </summary>
        /// <param name="parentProvider">Родительский провайдер.</param>
        public FrontPageSocialMediaPanelIconsViewController(IServiceProvider parentProvider)
        {
            // The container falls back to the parent provider for services it does not hold
            // itself.
            this.services = new ServiceContainer(parentProvider);
        }

        /// <summary>
        /// Разрушает экземпляр класса.
        /// </summary>
        ~FrontPageSocialMediaPanelIconsViewController()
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
        /// Задает количество панелей на текущий момент.
        /// </summary>
        /// <param name="panelCount">Количество панелей.</param>
        public void SetNumberOfPanels(int panelCount)
        {
            // The core area starts at 0,0, so icon rectangles are relative to the main panel and
            // its Left and Top are ignored. SetMainPanelInfo must run first, or every icon gets a
            // zero-sized area.
            Rectangle corePanelArea = this.GetCoreArea(this.mainPanelInfo);
            Rectangle paddedCorePanelArea = LayoutUtil.AddPadding(corePanelArea, this.corePanelPadding);

            // New PanelInfo objects are created, so instances obtained earlier from
            // GetIconPanelInfo no longer receive updates. A count of zero or less leaves the list
            // empty.
            this.iconPanelsInfo.Clear();

            for (int i = 0; i < panelCount; i++)
            {
                // Each step narrows the rectangle: the slot for this icon, then its padding, then
                // the image scale.
                Rectangle iconArea = this.GetIconArea(paddedCorePanelArea, i, panelCount);
                Rectangle paddedIconArea = LayoutUtil.AddPadding(iconArea, this.iconPanelPadding);
                Rectangle scaledPaddedIconArea = LayoutUtil.GetScaledArea(
                    paddedIconArea, this.iconImageScale);

                PanelInfo result = new PanelInfo();
                LayoutUtil.SetPanelInfo(
                    result,
                    scaledPaddedIconArea.Left,
                    scaledPaddedIconArea.Top,
                    scaledPaddedIconArea.Width,
                    scaledPaddedIconArea.Height);

                this.iconPanelsInfo.Add(result);
            }
        }

        /// <summary>
        /// Возвращает параметры панели иконки.
        /// </summary>
        /// <param name="number">Номер панели.</param>
        /// <returns>Параметры панели иконки.</returns>
        public PanelInfo GetIconPanelInfo(int number)
        {
            // Numbers at or past the panel count give null instead of an exception. Negative
            // numbers are not checked here and go to the list indexer.
            if (number >= this.iconPanelsInfo.Count) {
                return null;
            }

            return this.iconPanelsInfo[number];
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

            // This keeps the count from the last SetNumberOfPanels call. If that call has not been
            // made, nothing is updated.
            this.UpdateIconPanelsInfo(this.mainPanelInfo);
        }

        /// <summary>
        /// Возвращает прямоугольную область, в которую вписана главная панель.
        /// </summary>
        /// <param name="mainPanelInfo">Описание основной панели</param>
        /// <returns>Прямоугольная область главной панели.</returns>
        private Rectangle GetCoreArea(PanelInfo mainPanelInfo)
        {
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

        /// <summary>
        /// Возвращает прямоугольную область кнопки.
        /// </summary>
        /// <param name="corePanelArea">Прямоугольная область главной панели.</param>
        /// <param name="number">Номер кнопки.</param>
        /// <param name="count">Количество кнопок.</param>
        /// <returns>Прямоугольная область кнопки.</returns>
        private Rectangle GetIconArea(Rectangle corePanelArea, int number, int count)
        {
            // Icons share one row and split the width equally. For example, width 100 and count 3
            // give 33.33, so the icons start at 0, 33 and 66 and are each 33 wide, leaving the
            // last pixel column unused. Callers never pass count 0 because their loops run only
            // while i < count.
            double iconWidth = corePanelArea.Width * 1.0 / count;
            // Every icon takes the full height of the core area.
            double iconHeight = corePanelArea.Height * 1.0 / 1.0;

            int buttonLeft = (int)(iconWidth * number);
            int buttonTop = 0;

            int left = corePanelArea.X + buttonLeft;
            int top = corePanelArea.Y + buttonTop;
            int width = (int)iconWidth;
            int height = (int)iconHeight;

            Rectangle result = new Rectangle(left, top, width, height);

            return result;
        }

        /// <summary>
        /// Обновляет параметры всех панелей иконок.
        /// </summary>
        /// <param name="mainPanelInfo">Описание основной панели.</param>
        private void UpdateIconPanelsInfo(PanelInfo mainPanelInfo)
        {
            // This uses the same steps as SetNumberOfPanels but updates the existing PanelInfo
            // objects in place, so references already handed out see the new bounds.
            Rectangle corePanelArea = this.GetCoreArea(this.mainPanelInfo);
            Rectangle paddedCorePanelArea = LayoutUtil.AddPadding(corePanelArea, this.corePanelPadding);

            int count = this.iconPanelsInfo.Count;
            for (int i = 0; i < count; i++)
            {
                Rectangle iconArea = this.GetIconArea(paddedCorePanelArea, i, count);
                Rectangle paddedIconArea = LayoutUtil.AddPadding(iconArea, this.iconPanelPadding);
                Rectangle scaledPaddedIconArea = LayoutUtil.GetScaledArea(paddedIconArea, this.iconImageScale);

                PanelInfo iconPanel = this.iconPanelsInfo[i];
                LayoutUtil.SetPanelInfo(
                    iconPanel,
                    scaledPaddedIconArea.Left,
                    scaledPaddedIconArea.Top,
                    scaledPaddedIconArea.Width,
                    scaledPaddedIconArea.Height);
            }
        }
    }
}
