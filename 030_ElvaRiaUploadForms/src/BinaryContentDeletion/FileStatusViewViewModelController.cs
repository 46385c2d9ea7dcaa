/*
 * Creates and caches one FileStatusViewViewModel per FileStatusModel and listens to each cached
 * model's property changes. When a file's error message or status changes, it refreshes the cached
 * view model's message where needed and asks ChapterViewViewModelController, resolved through the
 * service container, to move the file into or out of its chapter's error list. The owning chapter
 * is found through ChapterModelController by the file's ChapterId. Cache access from the interface
 * methods is wrapped in a token handed to ThreadSafeAccessor and returned in finally blocks.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel.Design;
using System.Windows;
using ElvaRia.Upload.Forms.BinaryContentDeletion;
using ElvaRia.Data.Local;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Forms.ViewModels;
using XPTable.Models;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    internal class FileStatusViewViewModelController
        : IDisposable, IServiceProvider, IViewModelController
    {
        #region Data
        bool disposed;
        ServiceContainer services;
        int dataAccessToken;
        /// <summary>
        /// An entry here means the model's PropertyChanged is subscribed; SetViewViewModel and
        /// RemoveViewViewModel keep the two in step.
        /// </summary>
        Dictionary<FileStatusModel, FileStatusViewViewModel> viewViewModels;
        #endregion

        #region IDisposable
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(bool disposing)
        {
            if (!(disposed))
            {
                try
                {
                    services.Dispose();
                }
                catch { /*DO NOTHING*/ }
                disposed = true;
            }
        }
        #endregion

        #region IServiceProvider
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null) return services.GetService(serviceType);
            return null;
        }
        #endregion

        #region IViewModelController
        /// <summary>
        /// Get-or-create under the token, so repeated calls return the same instance and never add
        /// a duplicate key; a parameter that is not a FileStatusModel, null included, throws
        /// ArgumentException.
        /// </summary>
        ViewModelBase IViewModelController.CreateViewModel(object parameter)
        {
            FileStatusModel fileStatusModel = parameter as FileStatusModel;
            if (fileStatusModel == null) throw new ArgumentException("parameter must be of type FileStatusModel.");
            ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);
            try
            {
                FileStatusViewViewModel viewViewModel = GetViewModel(fileStatusModel);
                if (viewViewModel == null)
                {
                    viewViewModel = CreateViewModel(fileStatusModel);
                    SetViewViewModel(fileStatusModel, viewViewModel);
                }
                return viewViewModel;
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
            }
        }

        /// <summary>
        /// Returns null for an uncached model without creating one; ChapterViewViewModelController
        /// checks for that null before calling CreateViewModel.
        /// </summary>
        ViewModelBase IViewModelController.GetViewModel(object parameter)
        {
            FileStatusModel fileStatusModel = parameter as FileStatusModel;
            if (fileStatusModel == null) throw new ArgumentException("parameter must be of type FileStatusModel.");
            ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);
            try
            {
                return GetViewModel(fileStatusModel);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
            }
        }

        void IViewModelController.RemoveViewModel(object parameter)
        {
            FileStatusModel fileStatusModel = parameter as FileStatusModel;
            if (fileStatusModel == null) throw new ArgumentException("parameter must be of type FileStatusModel.");
            ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);
            try
            {
                RemoveViewViewModel(fileStatusModel);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
            }
        }
        #endregion
        
        #region FileStatusViewViewModelController
        public FileStatusViewViewModelController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            this.dataAccessToken = 0;
            this.viewViewModels = new Dictionary<FileStatusModel, FileStatusViewViewModel>();
        }

        ~FileStatusViewViewModelController()
        {
            Dispose(false);
        }
        
        /// <summary>
        /// Copies the error message and sets a back reference to the model.
        /// </summary>
        private FileStatusViewViewModel CreateViewModel(FileStatusModel fileStatusModel)
        {
            string errorMessage = fileStatusModel.ErrorMessage;
            FileTaskStatus status = fileStatusModel.TaskStatus;

            FileStatusViewViewModel viewViewModel = new FileStatusViewViewModel
            {
                ErrorMessage = errorMessage,
                FileStatusModel = fileStatusModel
            };
            return viewViewModel;
        }
        
        /// <summary>
        /// Dictionary.Add throws if the model is already cached; the get-or-create check prevents
        /// that on the interface path.
        /// </summary>
        private void SetViewViewModel(FileStatusModel fileStatusModel, FileStatusViewViewModel fileStatusViewViewModel)
        {
            viewViewModels.Add(fileStatusModel, fileStatusViewViewModel);
            fileStatusModel.PropertyChanged += fileStatusModel_PropertyChanged;
        }
        
        private FileStatusViewViewModel GetViewModel(FileStatusModel fileStatusModel)
        {
            Dictionary<FileStatusModel, FileStatusViewViewModel> viewViewModels = this.viewViewModels;
            if (viewViewModels.ContainsKey(fileStatusModel))
            {
                return viewViewModels[fileStatusModel];
            }
            return null;
        }
        
        /// <summary>
        /// Unsubscribes first so later changes on the model no longer reach the handler; unknown
        /// models are ignored.
        /// </summary>
        private void RemoveViewViewModel(FileStatusModel fileStatusModel)
        {
            Dictionary<FileStatusModel, FileStatusViewViewModel> viewViewModels = this.viewViewModels;
            if (viewViewModels.ContainsKey(fileStatusModel))
            {
                fileStatusModel.PropertyChanged -= fileStatusModel_PropertyChanged;
                viewViewModels.Remove(fileStatusModel);
            }
        }

        /// <summary>
        /// Looks up the owning chapter by ChapterId and hands the file to
        /// ChapterViewViewModelController, which adds or removes the file's entry in that chapter's
        /// list according to its current error status.
        /// </summary>
        private void UpdateChapterFileStatusViewViewModel(FileStatusModel fileStatusModel)
        {
            ChapterModelController.ModelParameter parameter = new ChapterModelController.ModelParameter
            {
                Id = fileStatusModel.ChapterId
            };

            ChapterModel chapterModel = ((IModelController)services.GetService<ChapterModelController>()).GetModel(parameter) as ChapterModel;
            services.GetService<ChapterViewViewModelController>().UpdateChapterFileStatusViewViewModel(fileStatusModel, chapterModel);
        }
        #endregion
        
        #region Event Handlers
        /// <summary>
        /// ErrorMessage updates the view model's text and then the chapter list, since list
        /// membership needs a non-empty message; Status updates only the chapter list, since a
        /// Failed or Cancelled flag is the other condition. Other property names are ignored.
        /// </summary>
        private void fileStatusModel_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "ErrorMessage")
            {
                FileStatusModel fileStatusModel = sender as FileStatusModel;
                FileStatusViewViewModel fileStatusViewViewModel = GetViewModel(fileStatusModel);
                fileStatusViewViewModel.ErrorMessage = fileStatusModel.ErrorMessage;
                UpdateChapterFileStatusViewViewModel(fileStatusModel);
            }
            else if (e.PropertyName == "Status")
            {
                FileStatusModel fileStatusModel = sender as FileStatusModel;
                FileStatusViewViewModel fileStatusViewViewModel = GetViewModel(fileStatusModel);
                UpdateChapterFileStatusViewViewModel(fileStatusModel);
            }
        }
        #endregion
    }
}
