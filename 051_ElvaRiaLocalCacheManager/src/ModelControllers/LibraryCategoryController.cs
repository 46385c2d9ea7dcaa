/*
 * Keeps one LibraryCategory per Id, creating it on the first request made through IModelController
 * and reusing it afterwards. Callers pass a LibraryCategoryController.Parameter boxed as object.
 * CreateModel and GetModel both look its Id up in _categories and, when it is absent, build a
 * category from the parameter and register it, which also subscribes to the category's
 * PropertyChanged. RemoveModel drops the entry and unsubscribes. Service requests go to a
 * ServiceContainer built over the parent provider, and that container is disposed with the
 * controller.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;

using ElvaRia.LocalCache.Manager.Interfaces;
using ElvaRia.LocalCache.Manager.Models;

namespace ElvaRia.LocalCache.Manager.ModelControllers
{
    internal class LibraryCategoryController : IDisposable, IServiceProvider, IModelController
    {
        private bool disposed;
        private ServiceContainer services;

        /// <summary>
        /// Keyed by Parameter.Id alone; ParentId and Title play no part in lookup.
        /// </summary>
        private Dictionary<int, LibraryCategory> _categories;

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Exceptions from disposing the container are swallowed, so disposed is still set and
        /// later calls do nothing. The finalizer also reaches this method, with disposing false.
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
                disposed = true ;
            }
        }

        /// <summary>
        /// ServiceContainer answers from its own registrations first and otherwise asks the parent
        /// provider given to the constructor.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
                return services.GetService(serviceType);
            return null;
        }

        public class Parameter
        {
            public int ParentId { get; set; }
            public int Id { get; set; }
            public string Title { get; set; }
        }

        #region IModelController Members

        /// <summary>
        /// A parameter of another type throws InvalidCastException, and a null one fails once its
        /// Id is read. A registered Id returns the stored category unchanged: after Id 5 is created
        /// with Title "A", a later call with Id 5 and Title "B" still yields "A".
        /// </summary>
        ModelBase IModelController.CreateModel(object parameter)
        {
            Parameter para = (Parameter)parameter;

            var category = GetModel(para);
            if (category == null)
            {
                category = CreateModel(para);
                Register(para, category);
            }

            return category;
        }

        ModelBase IModelController.GetModel(object parameter)
        {
            Parameter para = (Parameter)parameter;

            // This goes through CreateModel, so looking up an unknown Id also creates and
            // registers a category for it.
            return ((IModelController)this).CreateModel(para);
        }

        void IModelController.RemoveModel(object parameter)
        {
            Parameter para = (Parameter)parameter;
            // The check makes removing an unknown Id a no-op, where the dictionary indexer in
            // Unregister would otherwise throw.
            if (GetModel(para) != null)
            {
                Unregister(para);
            }
        }

        #endregion

        public LibraryCategoryController(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);

            _categories = new Dictionary<int, LibraryCategory>();
        }
        
        ~LibraryCategoryController()
        {
            Dispose(false);
        }

        #region Private Methods
        
        private LibraryCategory CreateModel(Parameter para)
        {
            return new LibraryCategory
            {
                ParentId = para.ParentId ,
                Id = para.Id,
                Title = para.Title
            };
        }

        private LibraryCategory GetModel(Parameter para)
        {
            if (_categories.ContainsKey(para.Id))
                return _categories[para.Id];
            return null;
        }

        private void Register(Parameter para, LibraryCategory category)
        {
            // Add throws on a duplicate key; the lookup in CreateModel runs before this, so the
            // key is never already present.
            _categories.Add(para.Id,category);
            category.PropertyChanged += Category_PropertyChanged;
        }

        private void Unregister(Parameter para)
        {
            _categories[para.Id].PropertyChanged -= Category_PropertyChanged;
            _categories.Remove(para.Id);
        }

        private void Category_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
        }


        #endregion
    }
}
