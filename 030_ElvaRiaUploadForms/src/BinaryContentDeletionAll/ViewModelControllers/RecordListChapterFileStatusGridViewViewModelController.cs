/*
 * Builds and caches the grid view model listing a chapter's file status rows for one record list,
 * and delegates each row to the item controller resolved from this controller's services.
 * CreateViewModel is get-or-create, keyed by list type and chapter model, and fills a new grid
 * with one row per file status entry present at that moment. The first registration of a chapter,
 * tracked by its Id, subscribes to its file status collection. Later additions then become rows
 * appended to every grid already built for that chapter, in whichever list types those exist.
 */
namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModelControllers
{
    using System;
    using System.Collections;
    using System.Collections.Generic;
    using System.Collections.Specialized;
    using System.ComponentModel;
    using System.ComponentModel.Design;
    using System.Linq;
    using ElvaRia.Library.Components;
    using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;
    using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Resources;
    using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;

    class RecordListChapterFileStatusGridViewViewModelController : IDisposable, IServiceProvider, IViewModelController
    {
        /// <summary>
        /// Both properties must be set; the chapter model is a dictionary key, and its Id ties
        /// later collection events back to it.
        /// </summary>
        public class Parameter
        {
            public RecordListTypes RecordListType
            {
                get;
                set;
            }

            public LibraryChapterModel LibraryChapterModel
            {
                get;
                set;
            }

            public Parameter()
            {
                // Empty
            }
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

        bool disposed;

        ServiceContainer services;

        object IServiceProvider.GetService(Type serviceType)
        {
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }

            return null;
        }

        /// <summary>
        /// A hit returns the existing grid without re-reading the chapter's current file statuses;
        /// a miss builds and registers a new one.
        /// </summary>
        ViewModelBase IViewModelController.CreateViewModel(object parameter)
        {
            var para = (Parameter)parameter;
            var viewModel = this.GetViewModel(para);

            if (viewModel == null)
            {
                viewModel = this.CreateViewModel(para);

                this.RegisterViewModel(para, viewModel);
            }

            return viewModel;
        }

        ViewModelBase IViewModelController.GetViewModel(object parameter)
        {
            var para = (Parameter)parameter;
            return this.GetViewModel(para);
        }

        void IViewModelController.RemoveViewModel(object parameter)
        {
            throw new System.NotSupportedException();
        }

        /// <summary>
        /// Keyed by the chapter model object, so a second instance for the same chapter is a
        /// different key unless the model type overrides equality.
        /// </summary>
        Dictionary<RecordListTypes, Dictionary<LibraryChapterModel, RecordListChapterFileStatusGridViewViewModel>> viewModels;
        /// <summary>
        /// Chapters already subscribed, keyed by Id; also maps a new file status's ParentId back to
        /// its chapter.
        /// </summary>
        Dictionary<int, LibraryChapterModel> models;

        public RecordListChapterFileStatusGridViewViewModelController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            // Only these four list types have buckets; any other RecordListType makes the indexers
            // throw KeyNotFoundException.
            this.viewModels = new Dictionary<RecordListTypes, Dictionary<LibraryChapterModel, RecordListChapterFileStatusGridViewViewModel>>
            {
                { RecordListTypes.All, new Dictionary<LibraryChapterModel, RecordListChapterFileStatusGridViewViewModel>() },
                { RecordListTypes.Failed, new Dictionary<LibraryChapterModel, RecordListChapterFileStatusGridViewViewModel>() },
                { RecordListTypes.Pending, new Dictionary<LibraryChapterModel, RecordListChapterFileStatusGridViewViewModel>() },
                { RecordListTypes.Removed, new Dictionary<LibraryChapterModel, RecordListChapterFileStatusGridViewViewModel>() },
            };
            this.models = new Dictionary<int, LibraryChapterModel>();
        }

        ~RecordListChapterFileStatusGridViewViewModelController()
        {
            this.Dispose(false);
        }

        RecordListChapterFileStatusGridViewViewModel CreateViewModel(Parameter para)
        {
            var model = para.LibraryChapterModel;
            var recordListType = para.RecordListType;
            var titleColumnHeader = TextStrings.TitleColumnHeader;
            var statusColumnHeader = TextStrings.StatusColumnHeader;
            var viewModel = new RecordListChapterFileStatusGridViewViewModel
            {
                LibraryChapterModel = model,
                RecordListType = recordListType,
                StatusColumnHeader = statusColumnHeader,
                TitleColumnHeader = titleColumnHeader,
            };
            // The item controller must be resolvable from this controller's provider chain. Its
            // get-or-create means rows are shared with any grid asking for the same list type,
            // parent and status.
            var viewModelController = (IViewModelController)this.GetService<RecordListChapterFileStatusGridItemViewViewModelController>();

            // Iterates a copy, so a change to the collection while rows are being built does not
            // break the enumeration.
            foreach (var libraryChapterFileStatusModel in model.LibraryChapterFileStatusModels.ToList())
            {
                var recordListChapterFileStatusGridItemViewViewModel = (RecordListChapterFileStatusGridItemViewViewModel)viewModelController.CreateViewModel(new RecordListChapterFileStatusGridItemViewViewModelController.Parameter
                {
                    LibraryChapterFileStatusModel = libraryChapterFileStatusModel,
                    RecordListType = recordListType,
                });

                viewModel.RecordListChapterFileStatusGridItemViewViewModels.Add(recordListChapterFileStatusGridItemViewViewModel);
            }

            return viewModel;
        }

        RecordListChapterFileStatusGridViewViewModel GetViewModel(Parameter para)
        {
            var model = para.LibraryChapterModel;
            var recordListType = para.RecordListType;
            var viewModelLibraryChapterViewModels = this.viewModels[recordListType];

            if (viewModelLibraryChapterViewModels.ContainsKey(model))
            {
                return viewModelLibraryChapterViewModels[model];
            }

            return null;
        }

        /// <summary>
        /// The grid is added with Dictionary.Add, relying on GetViewModel having missed first.
        /// Handlers are attached only the first time a chapter Id is seen, so a chapter shown in
        /// both All and Pending gets one PropertyChanged and one CollectionChanged subscription,
        /// not two.
        /// </summary>
        void RegisterViewModel(Parameter para, RecordListChapterFileStatusGridViewViewModel viewModel)
        {
            var model = para.LibraryChapterModel;
            var recordListType = para.RecordListType;
            var viewModelLibraryChapterViewModels = this.viewModels[recordListType];

            viewModelLibraryChapterViewModels.Add(model, viewModel);

            var id = model.Id;

            if (!this.models.ContainsKey(id))
            {
                model.PropertyChanged += this.model_PropertyChanged;
                model.LibraryChapterFileStatusModels.CollectionChanged += this.LibraryChapterFileStatusModels_CollectionChanged;

                this.models.Add(id, model);
            }
        }

        /// <summary>
        /// Each new status entry is handled for each list type that already has a grid for this
        /// chapter: that type's row is fetched or created and appended unless the grid already
        /// holds it. With grids in All and Failed and two new entries, up to four rows are added,
        /// two per grid.
        /// </summary>
        void AddLibraryChapterFileStatusModels(LibraryChapterModel model, List<LibraryChapterFileStatusModel> libraryChapterFileStatusModels)
        {
            var viewModelController = (IViewModelController)this.GetService<RecordListChapterFileStatusGridItemViewViewModelController>();

            foreach (var libraryChapterFileStatusModel in libraryChapterFileStatusModels)
            {
                foreach (var p in this.viewModels)
                {
                    var type = p.Key;
                    var dictionary = p.Value;

                    if (dictionary.ContainsKey(model))
                    {
                        var viewModel = dictionary[model];

                        var recordListChapterFileStatusGridItemViewViewModel = (RecordListChapterFileStatusGridItemViewViewModel)viewModelController.CreateViewModel(new RecordListChapterFileStatusGridItemViewViewModelController.Parameter
                        {
                            LibraryChapterFileStatusModel = libraryChapterFileStatusModel,
                            RecordListType = type,
                        });

                        // Because the item controller returns cached rows, a row placed when the
                        // grid was first built is found here and not added twice.
                        if (!viewModel.RecordListChapterFileStatusGridItemViewViewModels.Contains(recordListChapterFileStatusGridItemViewViewModel))
                        {
                            viewModel.RecordListChapterFileStatusGridItemViewViewModels.Add(recordListChapterFileStatusGridItemViewViewModel);
                        }
                    }
                }
            }
        }

        /// <summary>
        /// Treats every item in one Add notification as belonging to one chapter and takes the
        /// parent from the first; an empty batch returns before that lookup.
        /// </summary>
        void AddLibraryFileStatusViewModels(IList items)
        {
            var libraryChapterFileStatusModels = items.Cast<LibraryChapterFileStatusModel>().ToList();

            if (libraryChapterFileStatusModels.Count <= 0)
            {
                return;
            }

            var parentId = libraryChapterFileStatusModels.First().ParentId;
            // Throws KeyNotFoundException unless the item's ParentId equals the Id of a chapter
            // registered here.
            var model = this.models[parentId];

            // The item list is copied and the chapter resolved in the handler itself; the grid
            // updates run inside the delegate passed to UiInvokeExtensioncs.DispatchWpf.
            UiInvokeExtensioncs.DispatchWpf(() =>
            {
                this.AddLibraryChapterFileStatusModels(model, libraryChapterFileStatusModels);
            });
        }

        void model_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            var model = (LibraryChapterModel)sender;
            var propertyName = e.PropertyName;

            switch (propertyName)
            {
            }
        }

        /// <summary>
        /// Only Add notifications are acted on; other actions leave the grids unchanged.
        /// </summary>
        void LibraryChapterFileStatusModels_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            switch (e.Action)
            {
                case NotifyCollectionChangedAction.Add:
                    {
                        this.AddLibraryFileStatusViewModels(e.NewItems);

                        break;
                    }
            }
        }
    }
}
