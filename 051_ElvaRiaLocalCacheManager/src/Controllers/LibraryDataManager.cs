/*
 * Builds a tree of library categories, videos and chapters from a data reader found through a
 * service container, either on the calling thread or on a thread-pool thread. LoadLibraryData and
 * LoadLibraryDataAsync both run LoadLibraryDataFromDataReader. That method raises ProcessStarted,
 * fills the caller's root category recursively, then raises ProcessCompleted, or ProcessAborted
 * carrying the caught exception. Each model is built by a controller fetched from the same
 * container. The container is created on a parent provider, so services it cannot supply come from
 * that parent.
 */
#region Using Directives

using System;
using System.ComponentModel.Design;
using System.Threading;
using System.Windows;
using ElvaRia.LocalCache.Manager.DataAccess;
using ElvaRia.LocalCache.Manager.DataAccess.Models;
using ElvaRia.LocalCache.Manager.Interfaces;
using ElvaRia.LocalCache.Manager.Models;
using ElvaRia.LocalCache.Manager.ModelControllers;
using ElvaRia.Upload.Components;

#endregion

namespace ElvaRia.LocalCache.Manager.Controllers
{
    /// <summary>
    /// ILibraryDataManager is implemented explicitly, so the load methods and the events can be
    /// reached only through an interface reference.
    /// </summary>
    internal class LibraryDataManager : IDisposable, IServiceProvider, ILibraryDataManager
    {
        #region Fields

        private bool disposed;
        /// <summary>
        /// Set once in the constructor and released by Dispose; lookups this container cannot
        /// answer fall through to the parent provider.
        /// </summary>
        private ServiceContainer services;

        #endregion

        #region IDisposable Members

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Its body runs only on the first call. Any exception thrown while disposing the container
        /// is swallowed, so disposed still becomes true.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    services.Dispose();
                }
                catch
                {
                }

                disposed = true;
            }
        }

        #endregion

        #region IServiceProvider Members

        /// <summary>
        /// Returns null when there is no container; otherwise the container answers, falling back
        /// to the parent provider.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            return null;
        }

        #endregion

        public LibraryDataManager(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
        }

        #region Event

        /// <summary>
        /// Backing delegates for the three explicitly implemented events; null means nobody has
        /// subscribed.
        /// </summary>
        private EventHandler<LibraryDataManagerEventArgs> processStartedEventHandler;

        private EventHandler<LibraryDataManagerEventArgs> processCompletedEventHandler;

        private EventHandler<LibraryDataManagerEventArgs> processAbortedEventHandler;

        event EventHandler<LibraryDataManagerEventArgs> ILibraryDataManager.ProcessStarted
        {
            add
            {
                this.processStartedEventHandler += value;
            }
            remove
            {
                this.processStartedEventHandler -= value;
            }
        }

        event EventHandler<LibraryDataManagerEventArgs> ILibraryDataManager.ProcessCompleted
        {
            add
            {
                this.processCompletedEventHandler += value;
            }
            remove
            {
                this.processCompletedEventHandler -= value;
            }
        }

        event EventHandler<LibraryDataManagerEventArgs> ILibraryDataManager.ProcessAborted
        {
            add
            {
                this.processAbortedEventHandler += value;
            }
            remove
            {
                this.processAbortedEventHandler -= value;
            }
        }

        /// <summary>
        /// Handlers run synchronously on the loading thread, which is a thread-pool thread for
        /// asynchronous loads.
        /// </summary>
        private void OnProcessStarted(LibraryDataManagerEventArgs e)
        {
            if (this.processStartedEventHandler != null)
            {
                this.processStartedEventHandler(this, e);
            }
        }

        private void OnProcessCompleted(LibraryDataManagerEventArgs e)
        {
            if (this.processCompletedEventHandler != null)
            {
                this.processCompletedEventHandler(this, e);
            }
        }

        private void OnProcessAborted(LibraryDataManagerEventArgs e)
        {
            if (this.processAbortedEventHandler != null)
            {
                this.processAbortedEventHandler(this, e);
            }
        }

        #endregion

        #region ILibraryDataManager Members


        void ILibraryDataManager.LoadLibraryData(LibraryDataManagerParameter para)
        {
            LoadLibraryDataFromDataReader(para);
        }

        /// <summary>
        /// Returns at once; success or failure is reported only through ProcessCompleted or
        /// ProcessAborted, raised on the pool thread.
        /// </summary>
        void ILibraryDataManager.LoadLibraryDataAsync(LibraryDataManagerParameter para)
        {
            ThreadPool.QueueUserWorkItem(LoadLibraryDataFromDataReader, para);
        }

        #endregion

        #region Private Methods

        /// <summary>
        /// Each Create method fetches its controller from the service provider and casts the model
        /// returned by CreateModel to the concrete type.
        /// </summary>
        private LibraryCategory CreateSingleLibraryCategory(CategoryData categoryData)
        {
            return (LibraryCategory)((IModelController)this.GetService<LibraryCategoryController>()).CreateModel(new LibraryCategoryController.Parameter()
            {
                Id = categoryData.Id,
                ParentId = categoryData.ParentId,
                Title = categoryData.Title
            });
        }

        /// <summary>
        /// An ObjectType of 1 gives IsVideoObject true and any other value gives false.
        /// LoadChapters later uses that flag to choose between video and audio chapters. Selected
        /// always starts false.
        /// </summary>
        private LibraryVideo CreateLibraryVideo(VideoData videoData, LibraryCategory category)
        {
            return (LibraryVideo)((IModelController)this.GetService<LibraryVideoController>()).CreateModel(new LibraryVideoController.Parameter()
            {
                ParentId = videoData.ParentId,
                Id = videoData.Id,
                Selected = false,
                Title = videoData.Title,
                TrackingCode = videoData.TrackingCode,
                IsVideoObject = (videoData.ObjectType == 1)
            });
        }

        /// <summary>
        /// The chapter's ParentId comes from the video model, not from chapterData.
        /// </summary>
        private LibraryChapter CreateLibraryChapter(ChapterData chapterData, LibraryVideo video)
        {
            return (LibraryChapter)((IModelController)this.GetService<LibraryChapterController>()).CreateModel(new LibraryChapterController.Parameter()
            {
                Id = chapterData.Id,
                ParentId = video.Id,
                Title = chapterData.Title,
                Extension = chapterData.FileExtension,
                ApproximateSize = chapterData.ApproximateSize,
                ChapterChecksum = chapterData.Checksum
            });
        }

        /// <summary>
        /// Depth-first: each child is added to its parent and its whole subtree is loaded before
        /// the next sibling is read. Example: for a root with children A and B, A's subcategories
        /// and videos are all loaded before B is created.
        /// </summary>
        private void LoadCategories(LibraryCategory category)
        {
            var childCategories = this.GetService<ICvdbDataReader>().GetChildCategories(category.Id);
            foreach (var childCategory in childCategories)
            {
                var childLibraryCategory = CreateSingleLibraryCategory(childCategory);
                category.LibraryCategories.Add(childLibraryCategory);
                LoadCategoriesAndVideos(childLibraryCategory);
            }
        }

        private void LoadChapters(LibraryVideo video)
        {
            ICvdbDataReader reader = this.GetService<ICvdbDataReader>();
            ChapterData[] chapterDataArray = null;
            if (video.IsVideoObject)
            {
                chapterDataArray = reader.GetVideoChapters(video.Id);
            }
            else
            {
                chapterDataArray = reader.GetAudioChapters(video.Id);
            }

            // Chapters are attached in the order the reader returns them.
            foreach (var chapterData in chapterDataArray)
            {
                LibraryChapter libraryChapter = CreateLibraryChapter(chapterData, video);
                video.LibraryChapters.Add(libraryChapter);
            }
        }

        private void LoadVideos(LibraryCategory category)
        {
            var childVideos = this.GetService<ICvdbDataReader>().GetChildVideos(category.Id);
            foreach (var childVideo in childVideos)
            {
                var libraryVideo = CreateLibraryVideo(childVideo, category);
                // Chapters are loaded before the video is added, so the category only ever holds
                // videos whose chapter lists are already filled.
                LoadChapters(libraryVideo);
                category.LibraryVideos.Add(libraryVideo);
            }
        }

        /// <summary>
        /// Subcategories are loaded before this category's own videos.
        /// </summary>
        private void LoadCategoriesAndVideos(LibraryCategory category)
        {
            LoadCategories(category);
            LoadVideos(category);
        }

        /// <summary>
        /// Takes object so it can serve as the thread-pool callback. The state must be a
        /// LibraryDataManagerParameter, or the cast throws before any event is raised.
        /// </summary>
        private void LoadLibraryDataFromDataReader(object state)
        {
            LibraryDataManagerParameter para = (LibraryDataManagerParameter)state;
            // One args instance is shared by every event of a run, so abort handlers see the same
            // Parameter, now with Exception set.
            LibraryDataManagerEventArgs e = new LibraryDataManagerEventArgs()
            {
                Parameter = para
            };
            try
            {
                OnProcessStarted(e);

                ICvdbDataReader reader = this.GetService<ICvdbDataReader>();

                // The tree is built inside the caller's root model and nothing is returned. A
                // failure partway through leaves the branches that were already added in place.
                LibraryCategory rootCategory = para.RootLibraryCategoryModel;

                LoadCategoriesAndVideos(rootCategory);

                OnProcessCompleted(e);
            }
            catch (Exception ex)
            {
                // This also catches exceptions thrown by ProcessStarted or ProcessCompleted
                // handlers and reports them through ProcessAborted.
                e.Exception = ex;
                OnProcessAborted(e);
            }
        }

        #endregion

        /// <summary>
        /// Finalizer path for instances that were never disposed; Dispose suppresses it.
        /// </summary>
        ~LibraryDataManager()
        {
            Dispose(false);
        }
    }
}
