namespace ElvaRia.LocalCache.Manager.ViewModelControllers
{
    using System;
    using System.ComponentModel.Design;
    using ElvaRia.LocalCache.Manager.Models;
    using ElvaRia.LocalCache.Manager.Interfaces;

    /// <summary>
    /// LibraryTreeNodeDisplayController.
    /// </summary>
    internal class LibraryTreeNodeDisplayController :
        IDisposable, IServiceProvider, ILibraryTreeNodeDisplayController
    {
        #region Fields

        private bool disposed;
        private ServiceContainer services;
        private LibraryVideo lastAccessedLibraryRecordModel;

        #endregion Fields

        #region IDisposable Methods

        /// <summary>
        /// Dispose.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    this.services.Dispose();
                }
                catch { }
                disposed = true;
            }
        }

        #endregion IDisposable Methods

        #region IServiceProvider Interface

        /// <summary>
        /// Get service object. 
        /// </summary>
        /// <param name="serviceType"></param>
        /// <returns></returns>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }
            return null;
        }

        #endregion IServiceProvider Interface

        #region Implicit ILibraryTreeNodeDisplayController Interface Members

        /// <summary>
        /// ILibraryTreeNodeDisplayController.IsCheckable()
        /// </summary>
        /// <param name="model"></param>
        /// <returns></returns>
        bool? ILibraryTreeNodeDisplayController.IsCheckable(LibraryBaseData model)
        {
            bool? result = IsLibraryDataCheckable(model);
            return result;
        }

        /// <summary>
        /// ILibraryTreeNodeDisplayController.IsEnabled()
        /// </summary>
        /// <param name="model"></param>
        /// <returns></returns>
        bool ILibraryTreeNodeDisplayController.IsEnabled(LibraryBaseData model)
        {
            return IsLibraryDataEnabled(model);
        }

        /// <summary>
        /// ILibraryTreeNodeDisplayController.IsVisible()
        /// </summary>
        /// <param name="model"></param>
        /// <returns></returns>
        bool ILibraryTreeNodeDisplayController.IsVisible(LibraryBaseData model)
        {
            return IsLibraryDataVisible(model);
        }

        /// <summary>
        /// ILibraryTreeNodeDisplayController.AreDetailsVisible()
        /// </summary>
        /// <param name="model"></param>
        /// <returns></returns>
        bool ILibraryTreeNodeDisplayController.AreDetailsVisible(LibraryBaseData model)
        {
            // Details are never shown for any node.
            bool areDetailsVisible = false;

            return areDetailsVisible;
        }

        #endregion Implicit ILibraryTreeNodeDisplayController Interface Members

        #region Class Methods

        /// <summary>
        /// LibraryTreeNodeDisplayController's constructor.
        /// </summary>
        public LibraryTreeNodeDisplayController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
        }

        /// <summary>
        /// LibraryTreeNodeDisplayController's destructor.
        /// </summary>
        ~LibraryTreeNodeDisplayController()
        {
            Dispose(false);
        }

        /// <summary>
        /// Check the LibraryCategory is checkable or not.
        /// Checkable means whether any of the videos under this category can be download.
        /// </summary>
        /// <param name="model"></param>
        /// <returns></returns>
        private bool? IsLibraryCategoryCheckable(LibraryCategory model)
        {
            // This stays null only if the category has no subcategories and no videos. That case
            // ends as false, so the result is never null.
            bool? isCheckable = null;

            //Check if any sub collection is checkable, return true
            foreach (var subModel in model.LibraryCategories)
            {
                // Recursion goes as deep as the category tree and stops at the first subcategory
                // holding a checkable video.
                isCheckable = IsLibraryCategoryCheckable(subModel);
                if (isCheckable.HasValue && isCheckable.Value)
                    break;
            }
            // Videos are checked only when no subcategory was checkable. For example, a category
            // whose subcategory holds one pending video returns true without looking at its own
            // videos.
            if (!isCheckable.HasValue || !isCheckable.Value)
            {
                foreach (var subModel in model.LibraryVideos)
                {
                    isCheckable = IsLibraryVideoCheckable(subModel);
                    if (isCheckable.HasValue && isCheckable.Value)
                        break;
                }
            }

            if (!isCheckable.HasValue)
                isCheckable = false;

            return isCheckable;
        }

        /// <summary>
        /// Check the LibraryVideo is checkable or not.
        /// Checkable means whether this video can be download.
        /// </summary>
        /// <param name="model"></param>
        /// <returns></returns>
        private bool? IsLibraryVideoCheckable(LibraryVideo model)
        {
            // A video qualifies only if it syncs online, has a tracking code, and is not yet
            // downloaded. For example, a downloaded video gives false.
            bool? isCheckable = null;

            //check sync online
            if (model.SyncOnline && !string.IsNullOrEmpty(model.TrackingCode) && !model.Downloaded)
            {
                isCheckable = true;
            }
            else
            {
                isCheckable = false;
            }

            // This is never null, so GetCheckboxVisibility maps these results to Visible or
            // Hidden, not Collapsed.
            return isCheckable;
        }

        /// <summary>
        /// Check the LibraryBaseData is checkable or not.
        /// Checkable means whether it can be download
        /// </summary>
        /// <param name="model"></param>
        /// <returns></returns>
        private bool? IsLibraryDataCheckable(LibraryBaseData model)
        {
            bool? isCheckable = null;
            // Anything that is not a category is cast to LibraryVideo, so a LibraryChapter or
            // other subtype throws InvalidCastException here.
            if (model is LibraryCategory)     //Category
            {
                isCheckable = IsLibraryCategoryCheckable((LibraryCategory)model);
            }
            else   //Video
            {
                isCheckable = IsLibraryVideoCheckable((LibraryVideo)model);
            }
            return isCheckable;
        }

        /// <summary>
        /// Check the LibraryBaseData is enabled or not.
        /// </summary>
        /// <param name="model"></param>
        /// <returns></returns>
        private bool IsLibraryDataEnabled(LibraryBaseData model)
        {
            // Categories are always enabled; videos are enabled only when they sync online. Other
            // subtypes throw on the cast.
            if (model is LibraryCategory)     //For Category
                return true;
            return ((LibraryVideo)model).SyncOnline;    //For Video
        }

        /// <summary>
        /// Check the LibraryBaseData is visible or not.
        /// </summary>
        /// <param name="model"></param>
        /// <returns></returns>
        private bool IsLibraryDataVisible(LibraryBaseData model)
        {
            bool isVisible = false;
            if (model is LibraryCategory)     //For Category
            {
                isVisible = true;
            }
            else if (model is LibraryVideo)     //For Video
            {
                isVisible = true;
            }
            else if (model is LibraryChapter)  //Don't show Chapter now.
            {
                isVisible = false;
            }
            else
            {
                // Any LibraryBaseData subtype not listed above throws, so adding a subtype means
                // adding a branch here.
                throw new NotSupportedException("LibraryBaseData type was not supported. " + model.GetType().Name);
            }
            return isVisible;
        }

        #endregion Class Methods
    }
}
