/*
 * Keeps at most one ErrorMessageModel per service Guid and hands models out through the
 * IModelController methods, which cast the untyped parameter to the nested Parameter. CreateModel
 * looks the Guid up first and only builds and registers a model when none is stored, so repeated
 * calls with the same Guid return the same instance. RemoveModel drops the entry. Service lookups
 * go to a ServiceContainer chained to the parent provider given at construction, and Dispose
 * releases that container once.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;

using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ModelControllers
{
    internal class ErrorMessageModelController : IDisposable, IServiceProvider, IModelController
    {
        public class Parameter
        {
            public Guid ServiceGuid
            {
                get;
                set;
            }
        }

        /// <summary>
        /// The container falls back to parentProvider for services it doesn't hold itself, so
        /// lookups through this controller also reach the parent's services.
        /// </summary>
        public ErrorMessageModelController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            this.models = new Dictionary<Guid, ErrorMessageModel>();
        }

        ~ErrorMessageModelController()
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
            // The flag makes any later call do nothing, whether it comes from Dispose() or from
            // the finalizer. Both paths dispose the container.
            if (!this.disposed)
            {
                // Any exception from disposing the container is swallowed, so the flag below is
                // still set.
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
            // A parameter of another type throws InvalidCastException. A null parameter passes the
            // cast and then throws NullReferenceException on para.ServiceGuid.
            Parameter para = (Parameter) parameter;

            ErrorMessageModel model = this.GetModel(para);

            if (model == null)
            {
                model = this.CreateModel(para);
                this.Register(model, para);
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

            // This guard makes removing a Guid that was never registered a no-op.
            if (this.GetModel(para) != null)
            {
                this.Unregister(para);
            }
        }

        private ErrorMessageModel CreateModel(Parameter para)
        {
            Guid serviceGuid = para.ServiceGuid;

            return new ErrorMessageModel()
            {
                ServiceGuid = serviceGuid,
            };
        }

        private ErrorMessageModel GetModel(Parameter para)
        {
            if (this.models.ContainsKey(para.ServiceGuid))
            {
                return this.models[para.ServiceGuid];
            }

            return null;
        }

        private void Register(ErrorMessageModel model, Parameter para)
        {
            // Dictionary.Add throws on a duplicate Guid, but CreateModel only calls this after
            // GetModel found none.
            this.models.Add(para.ServiceGuid, model);
        }

        private void Unregister(Parameter para)
        {
            if (this.models.ContainsKey(para.ServiceGuid))
            {
                this.models.Remove(para.ServiceGuid);
            }
        }

        private bool disposed;
        private ServiceContainer services;
        private Dictionary<Guid, ErrorMessageModel> models;
    }
}
