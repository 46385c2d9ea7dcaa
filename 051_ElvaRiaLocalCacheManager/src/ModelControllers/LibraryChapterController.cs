/*
 * Keeps one LibraryChapter per Id, creating it from a LibraryChapterController.Parameter on the
 * first request made through IModelController and returning the same instance afterwards.
 * CreateModel and GetModel share the lookup-then-create path over the models dictionary, and
 * RemoveModel deletes an entry only when its Id is present. Chapters are stored without any change
 * subscription. Service requests are forwarded to a ServiceContainer over the parent provider,
 * which is disposed once, with any exception swallowed.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;

using ElvaRia.LocalCache.Manager.Interfaces;
using ElvaRia.LocalCache.Manager.Models;

namespace ElvaRia.LocalCache.Manager.ModelControllers
{
    internal class LibraryChapterController : IDisposable, IServiceProvider, IModelController
    {
        private bool disposed;
        private ServiceContainer services;

        /// <summary>
        /// Keyed by Parameter.Id only, so two chapters with equal Ids but different ParentIds share
        /// one entry.
        /// </summary>
        private Dictionary<int, LibraryChapter> models;

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The disposed flag makes repeated calls, including the one from the finalizer, do nothing
        /// after the first.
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
        /// Casting throws InvalidCastException for any other parameter type. The values in the
        /// parameter only matter when the Id is new; an existing chapter is returned without being
        /// updated.
        /// </summary>
        ModelBase IModelController.CreateModel(object parameter)
        {
            Parameter para = (Parameter)parameter;

            var chapter = GetModel(para);

            if (chapter == null)
            {
                chapter = CreateModel(para);
                Register(para, chapter);
            }
            
            return chapter;            
        }

        ModelBase IModelController.GetModel(object parameter)
        {
            Parameter para = (Parameter)parameter;
            // A lookup of an unknown Id therefore creates and stores that chapter.
            return ((IModelController)this).CreateModel(para);
        }

        void IModelController.RemoveModel(object parameter)
        {
            Parameter para = (Parameter)parameter;
            // An unknown Id is ignored instead of reaching the dictionary indexer, which would
            // throw.
            if (GetModel(para) != null)
            {
                Unregister(para);
            }
        }

        #endregion

        /// <summary>
        /// Carries the values copied into a new LibraryChapter. Size is not among them, so a newly
        /// created chapter starts with Size 0.
        /// </summary>
        public class Parameter
        {
            public int ParentId { get; set; }
            public int Id { get; set; }
            public string Title { get; set; }
            public string Extension { get; set; }
            public long ApproximateSize { get; set; }
            public string ChapterChecksum { get; set; }
        }

        public LibraryChapterController(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);

            models = new Dictionary<int, LibraryChapter>();
        }

        ~LibraryChapterController()
        {
            Dispose(false);
        }

        #region Private Methods

        /// <summary>
        /// Each assignment goes through a property setter. Nothing is subscribed yet, so any
        /// notification these setters raise has no listener.
        /// </summary>
        private LibraryChapter CreateModel(Parameter para)
        {
            return new LibraryChapter 
            { 
                Id = para.Id ,
                ParentId = para.ParentId ,
                Title = para.Title ,
                Extension = para.Extension,
                ApproximateSize = para.ApproximateSize,
                ChapterChecksum = para.ChapterChecksum
            };
        }

        private LibraryChapter GetModel(Parameter para)
        {
            if (models.ContainsKey(para.Id))
                return models[para.Id];

            return null;
        }

        private void Register(Parameter para, LibraryChapter model)
        {
            // Unlike the category and video controllers, this attaches no PropertyChanged handler,
            // so Unregister has nothing to detach.
            models.Add(para.Id, model);
        }

        private void Unregister(Parameter para)
        {
            var model = models[para.Id];
            models.Remove(para.Id);
        }

        private void model_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
        }

        #endregion
    }
}
