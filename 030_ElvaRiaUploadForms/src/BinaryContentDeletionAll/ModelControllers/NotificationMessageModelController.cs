/*
 * Keeps one NotificationMessageModel per ServiceGuid, creating it on the first request and
 * returning it unchanged afterwards. Unlike the record controller, it does not watch its models
 * for changes. CreateModel, GetModel and RemoveModel only add, look up and drop dictionary
 * entries, while GetService passes lookups to a private container chained to the constructor's
 * provider.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Collections.Concurrent;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Controllers;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ModelControllers
{
    internal class NotificationMessageModelController : IDisposable, IServiceProvider, IModelController
    {
        private bool disposed = false;
        private ServiceContainer services = null;
        private Dictionary<Guid, NotificationMessageModel> models = null;

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// Disposes the private container only once; any exception it throws is ignored.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    services.Dispose();
                }
                catch { }
                
                disposed = true;
            }
        }
        ~NotificationMessageModelController()
        {
            Dispose(false);
        }

        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
                return services.GetService(serviceType);
            return null;
        }

        /// <summary>
        /// The parameter must be a Parameter, or the cast throws. Two calls with the same
        /// ServiceGuid return the same model instance, and the second call builds nothing.
        /// </summary>
        ModelBase IModelController.CreateModel(object parameter)
        {
            Parameter para = (Parameter)parameter;

            NotificationMessageModel model = GetModel(para);
            if (model == null)
            {
                model = CreateModel(para);
                Register(model, para);
            }
            return model;
        }
        ModelBase IModelController.GetModel(object parameter)
        {
            Parameter para = (Parameter)parameter;
            return GetModel(para);
        }
        void IModelController.RemoveModel(object parameter)
        {
            Parameter para = (Parameter)parameter;
            if (GetModel(para) != null)
            {
                Unregister(para);
            }
        }

        public NotificationMessageModelController(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
            models = new Dictionary<Guid, NotificationMessageModel>();
        }

        private NotificationMessageModel CreateModel(Parameter para)
        {
            Guid serviceGuid = para.ServiceGuid;

            return new NotificationMessageModel()
            {
                ServiceGuid = serviceGuid
            };
        }
        private NotificationMessageModel GetModel(Parameter para)
        {
            Dictionary<Guid, NotificationMessageModel> models = this.models;
            Guid serviceGuid = para.ServiceGuid;

            if (models.ContainsKey(serviceGuid))
            {
                return models[serviceGuid];
            }

            return null;
        }
        private void Register(NotificationMessageModel model, Parameter para)
        {
            Dictionary<Guid, NotificationMessageModel> models = this.models;
            Guid serviceGuid = para.ServiceGuid;

            // Add throws on a repeated key; CreateModel calls Register only after GetModel found
            // nothing for that ServiceGuid.
            models.Add(serviceGuid, model);
        }
        private void Unregister(Parameter para)
        {
            Dictionary<Guid, NotificationMessageModel> models = this.models;
            Guid serviceGuid = para.ServiceGuid;

            if (models.ContainsKey(serviceGuid))
            {
                models.Remove(serviceGuid);
            }
        }

        /// <summary>
        /// ServiceGuid is both the dictionary key and the only value copied into a new model.
        /// </summary>
        public class Parameter
        {
            public Guid ServiceGuid { get; set; }
        }
    }
}
