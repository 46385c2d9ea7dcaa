/*
 * Holds one LibraryChapterModel per chapter Id. CreateModel returns the model stored under
 * Parameter.Id, or builds one from the six Parameter values and registers it. GetModel looks a
 * model up, and RemoveModel drops it when present. Entries stay keyed by the Id given at creation,
 * and nothing here reacts to later changes to a model's Id. Service lookups go to a
 * ServiceContainer chained to the parent provider, and Dispose releases it once.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;

using ElvaRia.Library.Components;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ModelControllers
{
    internal class LibraryChapterModelController : IDisposable, IServiceProvider, IModelController
    {
        public class Parameter
        {
            public int ParentId
            {
                get;
                set;
            }

            public int Id
            {
                get;
                set;
            }

            public string Title
            {
                get;
                set;
            }

            public string Extension
            {
                get;
                set;
            }

            public long ApproximateSize
            {
                get;
                set;
            }

            public LibraryFileStatus LibraryFileStatus
            {
                get;
                set;
            }
        }

        public LibraryChapterModelController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            this.models = new Dictionary<int, LibraryChapterModel>();
        }

        ~LibraryChapterModelController()
        {
            this.Dispose(false);
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The flag makes repeat calls do nothing. Exceptions from disposing the container are
        /// swallowed so the flag is still set.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!this.disposed)
            {
                try
                {
                    this.services.Dispose();
                }
                catch
                {
                }

                this.disposed = true;
            }
        }

        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }

            return null;
        }

        ModelBase IModelController.CreateModel(object parameter)
        {
            // The cast throws InvalidCastException for any other type. When a model already exists
            // for the Id, the other five values in the request are ignored.
            Parameter para = (Parameter) parameter;

            LibraryChapterModel model = this.GetModel(para);

            if (model == null)
            {
                model = this.CreateModel(para);
                this.Register(para, model);
            }
            
            return model;
        }

        ModelBase IModelController.GetModel(object parameter)
        {
            Parameter para = (Parameter) parameter;

            return this.GetModel(para);
        }

        void IModelController.RemoveModel(object parameter)
        {
            Parameter para = (Parameter) parameter;

            // Unregister indexes the map directly, so this check keeps an unknown Id from throwing
            // KeyNotFoundException.
            if (this.GetModel(para) != null)
            {
                this.Unregister(para);
            }
        }

        private LibraryChapterModel CreateModel(Parameter para)
        {
            int parentId = para.ParentId;
            int id = para.Id;
            string title = para.Title;
            string extension = para.Extension;
            long approximateSize = para.ApproximateSize;
            LibraryFileStatus libraryFileStatus = para.LibraryFileStatus;
            
            // Size is not among the parameters, so a new model starts with Size 0.
            // LibraryRecordModel.GetRemovedDataSize counts it as 0 until Size is set.
            return new LibraryChapterModel()
            {
                ParentId = parentId,
                Id = id,
                Extension = extension,
                ApproximateSize = approximateSize,
                LibraryFileStatus = libraryFileStatus,
                Title = title,
            };
        }

        private LibraryChapterModel GetModel(Parameter para)
        {
            if (this.models.ContainsKey(para.Id))
            {
                return this.models[para.Id];
            }

            return null;
        }

        private void Register(Parameter para, LibraryChapterModel model)
        {
            // Add throws on a duplicate Id, but CreateModel only reaches here when GetModel found
            // none.
            this.models.Add(para.Id, model);
        }

        private void Unregister(Parameter para)
        {
            LibraryChapterModel model = this.models[para.Id];

            this.models.Remove(para.Id);
        }

        private void model_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
        }

        private bool disposed;
        private ServiceContainer services;
        private Dictionary<int, LibraryChapterModel> models;
    }
}
