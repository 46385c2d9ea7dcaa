/*
 * Keeps one LibraryRecordModel per record Id and turns changes on those models into counts on the
 * record list size querier. CreateModel returns the cached model for an Id, or builds one from the
 * Parameter and subscribes to its PropertyChanged. RemoveModel drops the model and unsubscribes.
 * When a model's Selected, RemovalFailed or Removed property changes, the handler adds or removes
 * it in the Pending, Failed or Removed lists of IRecordListSizeQuerier. That querier is resolved
 * through this object's own container and so from its parent provider.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.ComponentModel;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Controllers;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ModelControllers
{
    internal class LibraryRecordModelController : IDisposable, IServiceProvider, IModelController
    {
        private bool disposed = false;
        private ServiceContainer services = null;
        private Dictionary<int, LibraryRecordModel> models = null;
        private List<LibraryRecordModel> processingModels = null;

        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// Both Dispose() and the finalizer dispose the private container, and only once; any
        /// exception it throws is ignored.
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
        ~LibraryRecordModelController()
        {
            Dispose(false);
        }

        /// <summary>
        /// Lookups the private container cannot answer fall through to the parent provider given to
        /// the constructor.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
                return services.GetService(serviceType);
            return null;
        }

        /// <summary>
        /// The parameter must be a Parameter, or the cast throws InvalidCastException. This is
        /// get-or-create by Id: a second call with Id 5 returns the first model unchanged and
        /// ignores the new Title, TrackingCode and Selected.
        /// </summary>
        ModelBase IModelController.CreateModel(object parameter)
        {
            Parameter para = (Parameter)parameter;

            LibraryRecordModel model = GetModel(para);
            if (model == null)
            {
                model = CreateModel(para);
                Register(para, model);
            }
            return model;
        }
        ModelBase IModelController.GetModel(object parameter)
        {
            Parameter para = (Parameter)parameter;
            return GetModel(para);
        }
        /// <summary>
        /// Does nothing for an Id that is not cached, which keeps the indexer in Unregister from
        /// throwing.
        /// </summary>
        void IModelController.RemoveModel(object parameter)
        {
            Parameter para = (Parameter)parameter;
            if (GetModel(para) != null)
            {
                Unregister(para);
            }
        }

        public LibraryRecordModelController(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
            models = new Dictionary<int, LibraryRecordModel>();
            processingModels = new List<LibraryRecordModel>();
        }

        private LibraryRecordModel CreateModel(Parameter para)
        {
            int parentId = para.ParentId;
            int id = para.Id;
            string title = para.Title;
            string trackingCode = para.TrackingCode;
            bool? selected = para.Selected;

            return new LibraryRecordModel()
            {
                ParentId = parentId,
                Id = id,
                Selected = selected,
                Title = title,
                TrackingCode = trackingCode
            };
        }
        private LibraryRecordModel GetModel(Parameter para)
        {
            Dictionary<int, LibraryRecordModel> models = this.models;
            int id = para.Id;

            if (models.ContainsKey(id))
            {
                return models[id];
            }

            return null;
        }
        private void Register(Parameter para, LibraryRecordModel model)
        {
            Dictionary<int, LibraryRecordModel> models = this.models;
            int id = para.Id;
            // Dictionary.Add throws on a duplicate Id; CreateModel checks GetModel first, so this
            // line is reached only for new Ids.
            models.Add(id, model);

            model.PropertyChanged += new PropertyChangedEventHandler(model_PropertyChanged);
        }
        private void Unregister(Parameter para)
        {
            Dictionary<int, LibraryRecordModel> models = this.models;
            int id = para.Id;
            LibraryRecordModel model = models[id];
            models.Remove(id);

            // A new delegate for the same instance method on this object compares equal, so this
            // detaches the handler added in Register.
            model.PropertyChanged -= new PropertyChangedEventHandler(model_PropertyChanged);
        }

        /// <summary>
        /// A null Selected counts as not selected. Selecting adds the record to the Pending list,
        /// and deselecting removes it unless the record is being removed.
        /// </summary>
        private void UpdateAfterModelSelected(LibraryRecordModel model)
        {
            IRecordListSizeQuerier sizeQuerier = ServiceProviderExtension.GetService<IRecordListSizeQuerier>(this);
            bool selected = model.Selected.HasValue ? model.Selected.Value : false;
            bool beingRemoved = model.BeingRemoved;

            if (selected)
            {
                sizeQuerier.AddRecord(new RecordListSizeQuerierParameter()
                {
                    LibraryRecordModel = model,
                    RecordListType = ViewModels.RecordListTypes.Pending
                });
            }
            else if (!beingRemoved)//We don't remove the counting till the removal process is done.
            {
                sizeQuerier.RemoveRecord(new RecordListSizeQuerierParameter()
                {
                    LibraryRecordModel = model,
                    RecordListType = ViewModels.RecordListTypes.Pending
                });
            }
        }
        /// <summary>
        /// When RemovalFailed turns true, the record moves from Pending to Failed. When it turns
        /// false, the record only leaves Failed and is not put back into Pending.
        /// </summary>
        private void UpdateAfterModelRemovalFailed(LibraryRecordModel model)
        {
            IRecordListSizeQuerier sizeQuerier = ServiceProviderExtension.GetService<IRecordListSizeQuerier>(this);

            if (model.RemovalFailed)
            {
                sizeQuerier.AddRecord(new RecordListSizeQuerierParameter()
                {
                    LibraryRecordModel = model,
                    RecordListType = ViewModels.RecordListTypes.Failed
                });
                sizeQuerier.RemoveRecord(new RecordListSizeQuerierParameter()
                {
                    LibraryRecordModel = model,
                    RecordListType = ViewModels.RecordListTypes.Pending
                });
            }
            else
            {
                sizeQuerier.RemoveRecord(new RecordListSizeQuerierParameter()
                {
                    LibraryRecordModel = model,
                    RecordListType = ViewModels.RecordListTypes.Failed
                });
            }
        }
        /// <summary>
        /// Removed follows the same pattern: true moves the record from Pending to Removed, and
        /// false only takes it out of Removed.
        /// </summary>
        private void UpdateAfterModelRemoved(LibraryRecordModel model)
        {
            IRecordListSizeQuerier sizeQuerier = ServiceProviderExtension.GetService<IRecordListSizeQuerier>(this);

            if (model.Removed)
            {
                sizeQuerier.AddRecord(new RecordListSizeQuerierParameter()
                {
                    LibraryRecordModel = model,
                    RecordListType = ViewModels.RecordListTypes.Removed
                });
                sizeQuerier.RemoveRecord(new RecordListSizeQuerierParameter()
                {
                    LibraryRecordModel = model,
                    RecordListType = ViewModels.RecordListTypes.Pending
                });
            }
            else
            {
                sizeQuerier.RemoveRecord(new RecordListSizeQuerierParameter()
                {
                    LibraryRecordModel = model,
                    RecordListType = ViewModels.RecordListTypes.Removed
                });
            }
        }

        /// <summary>
        /// Property names are matched as exact strings, so renaming a model property without
        /// changing these cases silently stops the counting. Other property names are ignored.
        /// </summary>
        private void model_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            LibraryRecordModel model = (LibraryRecordModel)sender;

            switch (e.PropertyName)
            {
                case "Selected":
                    UpdateAfterModelSelected(model);
                    break;
                case "RemovalFailed":
                    UpdateAfterModelRemovalFailed(model);
                    break;
                case "Removed":
                    UpdateAfterModelRemoved(model);
                    break;
            }
        }
        private void libraryDataRemover_RecordProcessStarted(object sender, LibraryDataRemoverEventArgs e)
        {
            LibraryRecordModel model = e.LibraryRecordModel;
            processingModels.Add(model);
        }
        private void libraryDataRemover_RecordProcessCompleted(object sender, LibraryDataRemoverEventArgs e)
        {
            LibraryRecordModel model = e.LibraryRecordModel;
            processingModels.Remove(model);
        }
        private void libraryDataRemover_RecordProcessAborted(object sender, LibraryDataRemoverEventArgs e)
        {
            LibraryRecordModel model = e.LibraryRecordModel;
            processingModels.Remove(model);
        }

        /// <summary>
        /// Id is the cache key; ParentId, Title, TrackingCode and Selected are used only when a new
        /// model is built.
        /// </summary>
        public class Parameter
        {
            public int ParentId { get; set; }
            public int Id { get; set; }
            public string Title { get; set; }
            public string TrackingCode { get; set; }
            public bool? Selected { get; set; }
        }
    }
}
