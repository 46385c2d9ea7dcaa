/*
 * Builds and caches one grid row view model per chapter file status entry for each record list, so
 * a repeated request for the same list type, parent and status returns the same instance. The
 * interface CreateViewModel looks a row up in a three-level cache keyed by list type, the model's
 * ParentId and its LibraryFileStatus. Only on a miss does it build a new row and register it.
 * Registration also records the model once per ParentId and status across all list types, and
 * subscribes to its PropertyChanged at that point.
 */
namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModelControllers
{
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.ComponentModel.Design;
    using System.Linq;
    using ElvaRia.Library.Components;
    using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;
    using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Resources;
    using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;

    class RecordListChapterFileStatusGridItemViewViewModelController : IDisposable, IServiceProvider, IViewModelController
    {
        /// <summary>
        /// Both properties must be set, since every lookup reads RecordListType and the model's
        /// ParentId and LibraryFileStatus.
        /// </summary>
        public class Parameter
        {
            public RecordListTypes RecordListType
            {
                get;
                set;
            }

            public LibraryChapterFileStatusModel LibraryChapterFileStatusModel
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
            // The disposed flag makes later calls no-ops, and an exception from disposing the
            // service container is swallowed so the flag is still set.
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
        /// A parameter that is not a Parameter throws InvalidCastException. Registering only after
        /// a cache miss keeps the Dictionary.Add calls in RegisterViewModel from hitting an
        /// existing key.
        /// </summary>
        ViewModelBase IViewModelController.CreateViewModel(object parameter)
        {
            var para = (Parameter) parameter;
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
        /// Row cache by list type, then ParentId, then status: one entry with ParentId 7 shown in
        /// both All and Failed yields two distinct rows.
        /// </summary>
        Dictionary<RecordListTypes, Dictionary<int, Dictionary<LibraryFileStatus, RecordListChapterFileStatusGridItemViewViewModel>>> viewModels;
        /// <summary>
        /// One entry per ParentId and status pair regardless of list type, which keeps
        /// PropertyChanged subscribed once per pair.
        /// </summary>
        Dictionary<int, Dictionary<LibraryFileStatus, LibraryChapterFileStatusModel>> models;

        public RecordListChapterFileStatusGridItemViewViewModelController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            // Only these four list types have a bucket; a Parameter with any other RecordListType
            // makes the indexer in GetViewModel throw KeyNotFoundException.
            this.viewModels = new Dictionary<RecordListTypes, Dictionary<int, Dictionary<LibraryFileStatus, RecordListChapterFileStatusGridItemViewViewModel>>>
            {
                { RecordListTypes.All, new Dictionary<int, Dictionary<LibraryFileStatus, RecordListChapterFileStatusGridItemViewViewModel>>() },
                { RecordListTypes.Failed, new Dictionary<int, Dictionary<LibraryFileStatus, RecordListChapterFileStatusGridItemViewViewModel>>() },
                { RecordListTypes.Pending, new Dictionary<int, Dictionary<LibraryFileStatus, RecordListChapterFileStatusGridItemViewViewModel>>() },
                { RecordListTypes.Removed, new Dictionary<int, Dictionary<LibraryFileStatus, RecordListChapterFileStatusGridItemViewViewModel>>() },
            };
            this.models = new Dictionary<int, Dictionary<LibraryFileStatus, LibraryChapterFileStatusModel>>();
        }

        ~RecordListChapterFileStatusGridItemViewViewModelController()
        {
            this.Dispose(false);
        }

        /// <summary>
        /// The title is the status value's ToString text, i.e. the enum member's name, or its
        /// number for an undefined value.
        /// </summary>
        string GetTitle(LibraryFileStatus libraryFileStatus)
        {
            return libraryFileStatus.ToString();
        }

        RecordListChapterFileStatusGridItemViewViewModel CreateViewModel(Parameter para)
        {
            var model = para.LibraryChapterFileStatusModel;
            var recordListType = para.RecordListType;
            // TextUtil chooses both texts from the list type and the model. Each Visibility is
            // Collapsed when its text is null or empty and Visible otherwise, so an empty error
            // message hides the error line while a non-empty message still shows.
            var errorMessage = TextUtil.GetErrorMessage(recordListType, model);
            var errorMessageVisibility = string.IsNullOrEmpty(errorMessage) ? System.Windows.Visibility.Collapsed : System.Windows.Visibility.Visible;
            var message = TextUtil.GetMessage(recordListType, model);
            var messageVisibility = string.IsNullOrEmpty(message) ? System.Windows.Visibility.Collapsed : System.Windows.Visibility.Visible;
            var libraryFileStatus = model.LibraryFileStatus;
            var title = this.GetTitle(libraryFileStatus);
            var viewModel = new RecordListChapterFileStatusGridItemViewViewModel
            {
                ErrorMessage = errorMessage,
                ErrorMessageVisibility = errorMessageVisibility,
                LibraryChapterFileStatusModel = model,
                Message = message,
                MessageVisibility = messageVisibility,
                RecordListType = recordListType,
                Title = title,
            };

            return viewModel;
        }

        /// <summary>
        /// Returns null rather than throwing when either the ParentId level or the status level is
        /// absent, which tells the caller to build a new row.
        /// </summary>
        RecordListChapterFileStatusGridItemViewViewModel GetViewModel(Parameter para)
        {
            var model = para.LibraryChapterFileStatusModel;
            var recordListType = para.RecordListType;
            var parentId = model.ParentId;
            var libraryFileStatus = model.LibraryFileStatus;
            var viewModelLibraryFileStatusViewModels = this.viewModels[recordListType];

            if (!viewModelLibraryFileStatusViewModels.ContainsKey(parentId))
            {
                return null;
            }

            var viewModelLibraryFileStatusViewModel = viewModelLibraryFileStatusViewModels[parentId];

            if (!viewModelLibraryFileStatusViewModel.ContainsKey(libraryFileStatus))
            {
                return null;
            }

            return viewModelLibraryFileStatusViewModel[libraryFileStatus];
        }

        /// <summary>
        /// Creates the ParentId level on first use. The status level uses Add, which throws
        /// ArgumentException on an existing key, so this must only run after GetViewModel found
        /// nothing.
        /// </summary>
        void RegisterViewModel(Parameter para, RecordListChapterFileStatusGridItemViewViewModel viewModel)
        {
            var model = para.LibraryChapterFileStatusModel;
            var recordListType = para.RecordListType;
            var parentId = model.ParentId;
            var libraryFileStatus = model.LibraryFileStatus;
            var viewModelLibraryFileStatusViewModels = this.viewModels[recordListType];
            Dictionary<LibraryFileStatus, RecordListChapterFileStatusGridItemViewViewModel> viewModelLibraryFileStatusViewModel = null;

            if (viewModelLibraryFileStatusViewModels.ContainsKey(parentId))
            {
                viewModelLibraryFileStatusViewModel = viewModelLibraryFileStatusViewModels[parentId];
            }
            else
            {
                viewModelLibraryFileStatusViewModel = new Dictionary<LibraryFileStatus, RecordListChapterFileStatusGridItemViewViewModel>();

                viewModelLibraryFileStatusViewModels.Add(parentId, viewModelLibraryFileStatusViewModel);
            }

            viewModelLibraryFileStatusViewModel.Add(libraryFileStatus, viewModel);

            Dictionary<LibraryFileStatus, LibraryChapterFileStatusModel> modelLibraryFileStatusModels = null;

            if (this.models.ContainsKey(parentId))
            {
                modelLibraryFileStatusModels = this.models[parentId];
            }
            else
            {
                modelLibraryFileStatusModels = new Dictionary<LibraryFileStatus, LibraryChapterFileStatusModel>();

                this.models.Add(parentId, modelLibraryFileStatusModels);
            }

            // Only the first model stored for a ParentId and status pair is kept and subscribed;
            // when the pair arrives again for another list type, no second handler is attached.
            if (!modelLibraryFileStatusModels.ContainsKey(libraryFileStatus))
            {
                modelLibraryFileStatusModels.Add(libraryFileStatus, model);

                model.PropertyChanged += this.model_PropertyChanged;
            }
        }

        void model_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            var model = (LibraryChapterFileStatusModel)sender;
            var propertyName = e.PropertyName;

            switch (propertyName)
            {
                case "StatusValid":
                    {
                        break;
                    }
            }
        }
    }
}
