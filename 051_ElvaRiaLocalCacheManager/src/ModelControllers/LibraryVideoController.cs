/*
 * Keeps one LibraryVideo per Id, created on first request through IModelController from a
 * LibraryVideoController.Parameter and reused on every later request for that Id. CreateModel and
 * GetModel share the lookup-then-create path over _videos. Registering a video subscribes
 * LibraryVideo_PropertyChanged, and RemoveModel removes the entry and detaches that handler.
 * Services come from a ServiceContainer layered over the parent provider, which is disposed with
 * the controller.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;

using ElvaRia.LocalCache.Manager.Interfaces;
using ElvaRia.LocalCache.Manager.Models;

namespace ElvaRia.LocalCache.Manager.ModelControllers
{
    internal class LibraryVideoController : IDisposable, IServiceProvider, IModelController
    {        
        private bool disposed;
        private ServiceContainer services;

        /// <summary>
        /// Keyed by Parameter.Id; the other parameter values are used only when the video is first
        /// created.
        /// </summary>
        private Dictionary<int, LibraryVideo> _videos;

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The container is disposed once; exceptions are swallowed so the flag is still set.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    // End Services
                    services.Dispose();
                }
                catch { };
                disposed = true;
            }
        }

        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
                return services.GetService(serviceType);
            return null;
        }

        #region IModelController Members

        /// <summary>
        /// For an existing Id the stored video is returned even if the parameter's Title, Selected
        /// or TrackingCode differ from it.
        /// </summary>
        ModelBase IModelController.CreateModel(object parameter)
        {
            Parameter para = (Parameter)parameter;
            
            var video = GetModel(para);
            if (video == null)
            {
                video = CreateModel(para);
                Register(para, video);
            }

            return video;
        }

        ModelBase IModelController.GetModel(object parameter)
        {
            Parameter para = (Parameter)parameter;
            // Going through CreateModel means a lookup of an unknown Id registers a new video.
            return ((IModelController)this).CreateModel(para);
        }

        void IModelController.RemoveModel(object parameter)
        {
            Parameter para = (Parameter)parameter;
            // Skips unknown Ids, which would otherwise throw KeyNotFoundException in Unregister.
            if (GetModel(para) != null)
            {
                Unregister(para);
            }
        }

        #endregion

        /// <summary>
        /// Selected is nullable so it can hold an unset state besides true and false;
        /// LibraryCategory.GetSelectedVideos treats null as not selected.
        /// </summary>
        public class Parameter
        {
            public int ParentId { get; set; }
            public int Id { get; set;  }
            public string Title { get; set;  }
            public string TrackingCode { get; set; }
            public bool? Selected { get; set;  }
            public bool IsVideoObject { get; set; }
        }

        public LibraryVideoController(IServiceProvider parentProvider)
        {

            services = new ServiceContainer(parentProvider);

            _videos = new Dictionary<int, LibraryVideo>();
        }

        ~LibraryVideoController()
        {
            Dispose(false);
        }

        #region Private Methods
                
        /// <summary>
        /// Setting TrackingCode also sets SyncOnline on the new video: a non-empty code makes it
        /// true, and null or "" leaves it false.
        /// </summary>
        private LibraryVideo CreateModel(Parameter para)
        {
            return new LibraryVideo
            {
                ParentId = para.ParentId,
                Id = para.Id,
                Selected = para.Selected,
                Title = para.Title,                
                TrackingCode = para.TrackingCode,
                IsVideoObject = para.IsVideoObject
            };
        }

        private LibraryVideo GetModel(Parameter para)
        {
            if (_videos.ContainsKey(para.Id))
                return _videos[para.Id];
            return null;
        }

        private void Register(Parameter para, LibraryVideo video)
        {
            _videos.Add(para.Id, video);
            video.PropertyChanged += LibraryVideo_PropertyChanged;
        }


        /// <summary>
        /// The video is read before removal so the handler can still be detached from it after the
        /// key is gone.
        /// </summary>
        private void Unregister(Parameter para)
        {
            var video = _videos[para.Id];
            _videos.Remove(para.Id);
            video.PropertyChanged -= LibraryVideo_PropertyChanged;
        }

        /// <summary>
        /// The sender is the registered video that raised the change, and e.PropertyName carries
        /// the name passed to OnPropertyChanged, such as "Selected".
        /// </summary>
        private void LibraryVideo_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            var video = sender as LibraryVideo;
            var propertyName = e.PropertyName;

            switch (propertyName)
            {
                case "Selected":
                    break;
                default:
                    break;
            }
        }

        #endregion
    }
}
