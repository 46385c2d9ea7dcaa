/*
 * Holds one LibraryCategoryModel per category Id and keeps that map current when a model's Id
 * changes. CreateModel reuses the model stored under Parameter.Id, or builds one from ParentId, Id
 * and Title, registers it and subscribes to its PropertyChanged. RemoveModel unsubscribes from the
 * model and drops it. Service lookups go to a ServiceContainer chained to the parent provider, and
 * Dispose releases it once.
 */
using System;
using System.Collections.Generic;
using System.Linq;
using System.ComponentModel.Design;

using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ModelControllers
{
    internal partial class LibraryCategoryModelController : IDisposable, IServiceProvider, IModelController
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
        }

        public LibraryCategoryModelController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            this.models = new Dictionary<int, LibraryCategoryModel>();
        }

        ~LibraryCategoryModelController()
        {
            this.Dispose(false);
        }

        public void Dispose()
        {
            this.Dispose(true);
            GC.SuppressFinalize(this);
        }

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
            // The cast throws InvalidCastException for any other parameter type. Lookup uses only
            // Id, so when a model already exists the ParentId and Title of a repeat request are
            // ignored.
            Parameter para = (Parameter) parameter;

            LibraryCategoryModel model = this.GetModel(para);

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

            // Unregister indexes the map directly, so this check keeps a missing Id from throwing
            // KeyNotFoundException.
            if (this.GetModel(para) != null)
            {
                this.Unregister(para);
            }
        }

        private LibraryCategoryModel CreateModel(Parameter para)
        {
            int parentId = para.ParentId;
            int id = para.Id;
            string title = para.Title;
            
            return new LibraryCategoryModel()
            {
                ParentId = parentId,
                Id = id,
                Title = title,
            };
        }

        private LibraryCategoryModel GetModel(Parameter para)
        {
            if (this.models.ContainsKey(para.Id))
            {
                return this.models[para.Id];
            }

            return null;
        }

        private void Register(Parameter para, LibraryCategoryModel model)
        {
            // Add throws on a duplicate Id, but CreateModel only reaches here when GetModel found
            // none.
            this.models.Add(para.Id, model);

            // This subscription is what lets model_PropertyChanged move the entry when the model's
            // Id is set to a new value.
            model.PropertyChanged += this.model_PropertyChanged;
        }

        private void Unregister(Parameter para)
        {
            // Unsubscribes before removing, so a dropped model no longer changes the map. para.Id
            // has to be the model's current key, which after a re-key is its new Id.
            this.models[para.Id].PropertyChanged -= this.model_PropertyChanged;
            this.models.Remove(para.Id);
        }

        /// <summary>
        /// Keeps the lookup in step with the model: a category whose Id changes is found under its
        /// new Id.
        /// </summary>
        private void model_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            var model = (LibraryCategoryModel)sender;
            // Any other property, or a new Id that is already a key, leaves the map untouched; in
            // the second case the model stays under its old key. Example: a model stored under 5
            // is set to Id 9 while another model holds 9, so it is still found under 5.
            if (e.PropertyName != "Id" || this.models.ContainsKey(model.Id))
                return;
            // ToList takes a snapshot of the matching entries, because the dictionary can't be
            // changed while it is being enumerated. Example: a model stored under 5 gets Id 9, so
            // key 5 is removed here and key 9 is added below.
            foreach (var pair in this.models.Where(p => ReferenceEquals(p.Value, model)).ToList())
                this.models.Remove(pair.Key);
            this.models.Add(model.Id, model);
        }

        private bool disposed;
        private ServiceContainer services;
        private Dictionary<int, LibraryCategoryModel> models;
    }
}
