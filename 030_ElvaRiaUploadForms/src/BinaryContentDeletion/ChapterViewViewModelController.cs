/*
 * Builds and caches one ChapterViewViewModel per ChapterModel and keeps each in step with its
 * model by listening to the model's property changes and to its FileStatusModels collection. A
 * file-status entry appears in a chapter's list only while that file has a failed or cancelled
 * status with a non-empty error message, and the list's visibility is recomputed after each
 * change. Changes to the chapter's Successful flag are passed on to RecordViewViewModelController,
 * which, like the other collaborating controllers, is found through a service container built over
 * the parent provider. FileStatusViewViewModelController calls back into
 * UpdateChapterFileStatusViewViewModel when a file's status or message changes.
 */
using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.ComponentModel.Design;
using System.Linq;
using System.Windows;
using ElvaRia.Data.Local;
using ElvaRia.Upload.Components;
using ElvaRia.Upload.Forms.BinaryContentDeletion;
using ElvaRia.Upload.Forms.ViewModels;
using XPTable.Models;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    internal class ChapterViewViewModelController
        : IDisposable, IServiceProvider, IViewModelController
    {
        #region Data
        bool disposed;
        /// <summary>
        /// Built over the parent provider, so GetService falls back to the parent for any service
        /// not added here; the sibling controllers are resolved through it.
        /// </summary>
        ServiceContainer services;
        /// <summary>
        /// Passed by ref to ThreadSafeAccessor around the dictionary work done by the interface
        /// methods.
        /// </summary>
        int dataAccessToken;
        /// <summary>
        /// Cache of view models keyed by model; an entry here also means the model's two events are
        /// subscribed.
        /// </summary>
        Dictionary<ChapterModel, ChapterViewViewModel> viewViewModels;
        /// <summary>
        /// Reverse map from a chapter's FileStatusModels collection to its chapter, needed because
        /// the collection-changed event reports only the collection as sender.
        /// </summary>
        Dictionary<ObservableCollection<FileStatusModel>, ChapterModel> chapterModels;
        #endregion

        #region IDisposable
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// The disposed flag makes repeated calls dispose the container only once; any exception
        /// from the container is swallowed so the flag is still set.
        /// </summary>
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
        /// Get-or-create under the access token: a second call for the same model returns the
        /// cached instance, so SetViewViewModel's Dictionary.Add never meets a duplicate key on
        /// this path. Any parameter that is not a ChapterModel, null included, throws
        /// ArgumentException.
        /// </summary>
        ViewModelBase IViewModelController.CreateViewModel(object parameter)
        {
            ChapterModel chapterModel = parameter as ChapterModel;
            if (chapterModel == null) throw new ArgumentException("parameter must be of type ChapterModel.");
            ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);
            try
            {
                ChapterViewViewModel viewViewModel = GetViewModel(chapterModel);
                if (viewViewModel == null)
                {
                    viewViewModel = CreateViewModel(chapterModel);
                    SetViewViewModel(chapterModel, viewViewModel);
                }
                return viewViewModel;
            }
            finally
            {
                // In finally so the token is returned even when creation or subscription throws.
                ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
            }
        }

        /// <summary>
        /// Returns null for a model with no cached view model; it never creates one.
        /// </summary>
        ViewModelBase IViewModelController.GetViewModel(object parameter)
        {
            ChapterModel chapterModel = parameter as ChapterModel;
            if (chapterModel == null) throw new ArgumentException("parameter must be of type ChapterModel.");
            ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);
            try
            {
                return GetViewModel(chapterModel);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
            }
        }

        /// <summary>
        /// Removing a model that was never cached does nothing.
        /// </summary>
        void IViewModelController.RemoveViewModel(object parameter)
        {
            ChapterModel chapterModel = parameter as ChapterModel;
            if (chapterModel == null) throw new ArgumentException("parameter must be of type ChapterModel.");
            ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);
            try
            {
                RemoveViewViewModel(chapterModel);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
            }
        }
        #endregion
        
        #region ChapterViewViewModelController
        public ChapterViewViewModelController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            this.dataAccessToken = 0;
            this.viewViewModels = new Dictionary<ChapterModel, ChapterViewViewModel>();
            this.chapterModels = new Dictionary<ObservableCollection<FileStatusModel>, ChapterModel>();
        }

        ~ChapterViewViewModelController()
        {
            Dispose(false);
        }

        /// <summary>
        /// Entry point used by FileStatusViewViewModelController after a file's status or error
        /// message changes. It looks up both cached view models, adds or removes the file's entry
        /// in the chapter's list according to its error status, then recomputes the list's
        /// visibility. The file view model is only looked up here, not created.
        /// </summary>
        public void UpdateChapterFileStatusViewViewModel(FileStatusModel fileStatusModel, ChapterModel chapterModel)
        {
            ChapterViewViewModel chapterViewViewModel = GetViewModel(chapterModel);
            FileStatusViewViewModel fileStatusViewViewModel =
                ((IViewModelController)services.GetService<FileStatusViewViewModelController>()).GetViewModel(fileStatusModel) as FileStatusViewViewModel;
            UpdateChapterViewViewModelFileStatusCollection(fileStatusModel, fileStatusViewViewModel, chapterModel, chapterViewViewModel);
            UpdateChapterViewViewModelFileStatusCollectionVisibility(chapterModel, chapterViewViewModel);
        }

        /// <summary>
        /// Copies the model's values into a new view model; Id and Number become strings via
        /// ToString. The file list starts empty, and ErrorMessageVisibility keeps the constructor's
        /// Collapsed.
        /// </summary>
        private ChapterViewViewModel CreateViewModel(ChapterModel chapterModel)
        {
            string id = chapterModel.Id.ToString();
            string title = chapterModel.Title;
            string number = chapterModel.Number.ToString();
            string errorMessage = chapterModel.ErrorMessage;
            bool successful = chapterModel.Successful;
            
            ChapterViewViewModel viewViewModel = new ChapterViewViewModel
            {
                Id = id,
                Title = title,
                Number = number,
                ErrorMessage = errorMessage,
                Successful = successful,
                ChapterModel = chapterModel
            };
            return viewViewModel;
        }
        
        private ChapterViewViewModel GetViewModel(ChapterModel chapterModel)
        {
            Dictionary<ChapterModel, ChapterViewViewModel> viewViewModels = this.viewViewModels;
            if (viewViewModels.ContainsKey(chapterModel))
            {
                return viewViewModels[chapterModel];
            }
            return null;
        }
        
        /// <summary>
        /// Registers the model in both dictionaries and subscribes to both events;
        /// RemoveViewViewModel undoes exactly these four steps. Dictionary.Add throws if the model
        /// or its collection is already registered.
        /// </summary>
        private void SetViewViewModel(ChapterModel chapterModel, ChapterViewViewModel chapterViewViewModel)
        {
            viewViewModels.Add(chapterModel, chapterViewViewModel);
            chapterModel.PropertyChanged += chapterModel_PropertyChanged;
            chapterModel.FileStatusModels.CollectionChanged += FileStatusModels_CollectionChanged;
            chapterModels.Add(chapterModel.FileStatusModels, chapterModel);
        }
        
        /// <summary>
        /// Unsubscribes before dropping the entries so no later event reaches a handler whose
        /// lookups would fail; an unregistered model is ignored.
        /// </summary>
        private void RemoveViewViewModel(ChapterModel chapterModel)
        {
            Dictionary<ChapterModel, ChapterViewViewModel> viewViewModels = this.viewViewModels;
            if (viewViewModels.ContainsKey(chapterModel))
            {
                chapterModel.PropertyChanged -= chapterModel_PropertyChanged;
                chapterModel.FileStatusModels.CollectionChanged -= FileStatusModels_CollectionChanged;
                chapterModels.Remove(chapterModel.FileStatusModels);
                viewViewModels.Remove(chapterModel);
            }
        }
        
        /// <summary>
        /// Resolves the chapter's owning record through RecordModelController, keyed by the
        /// chapter's RecordId.
        /// </summary>
        private RecordModel GetRecordModel(ChapterModel chapterModel)
        {
            RecordModelController.ModelParameter parameter = new RecordModelController.ModelParameter
            {
                Id = chapterModel.RecordId
            };

            return ((IModelController)services.GetService<RecordModelController>()).GetModel(parameter) as RecordModel;
        }

        /// <summary>
        /// Handles added files: reuses each file's view model if the file controller already has
        /// one, otherwise creates it there, then puts it in or keeps it out of the chapter's list
        /// by its error status. ToArray copies the items before looping, and visibility is
        /// recomputed once after the whole batch.
        /// </summary>
        private void AddNewItems(System.Collections.IList newObjects, ChapterModel chapterModel, ChapterViewViewModel chapterViewViewModel)
        {
            IViewModelController viewViewModelController = services.GetService<FileStatusViewViewModelController>();
            foreach (FileStatusModel fileStatusModel in newObjects.Cast<FileStatusModel>().ToArray())
            {
                FileStatusViewViewModel fileStatusViewViewModel = viewViewModelController.GetViewModel(fileStatusModel) as FileStatusViewViewModel;
                if (fileStatusViewViewModel == null)
                {
                    fileStatusViewViewModel = viewViewModelController.CreateViewModel(fileStatusModel) as FileStatusViewViewModel;
                }
                UpdateChapterViewViewModelFileStatusCollection(fileStatusModel, fileStatusViewViewModel, chapterModel, chapterViewViewModel);
            }
            UpdateChapterViewViewModelFileStatusCollectionVisibility(chapterModel, chapterViewViewModel);
        }

        /// <summary>
        /// Drops the entries of removed files; a file with no view model, or whose entry is not in
        /// the list, is skipped. The file controller's own cache is left as it is.
        /// </summary>
        private void RemoveOldItems(System.Collections.IList oldObjects, ChapterViewViewModel chapterViewViewModel)
        {
            IViewModelController viewViewModelController = services.GetService<FileStatusViewViewModelController>();
            foreach (FileStatusModel fileStatusModel in oldObjects.Cast<FileStatusModel>().ToArray())
            {
                FileStatusViewViewModel fileStatusViewViewModel = viewViewModelController.GetViewModel(fileStatusModel) as FileStatusViewViewModel;
                if (fileStatusViewViewModel != null)
                {
                    if (chapterViewViewModel.FileStatusViewViewModels.Contains(fileStatusViewViewModel))
                    {
                        UiInvokeExtensioncs.Dispatch(() => chapterViewViewModel.FileStatusViewViewModels.Remove(fileStatusViewViewModel));
                    }
                }
            }
            UpdateChapterViewViewModelFileStatusCollectionVisibility(chapterViewViewModel.ChapterModel, chapterViewViewModel);
        }

        /// <summary>
        /// A Reset event does not list the old items, so the whole list is cleared; visibility is
        /// then recomputed from the chapter's current files.
        /// </summary>
        private void RemoveAllItems(ChapterViewViewModel chapterViewViewModel)
        {
            UiInvokeExtensioncs.Dispatch(() => chapterViewViewModel.FileStatusViewViewModels.Clear());
            UpdateChapterViewViewModelFileStatusCollectionVisibility(chapterViewViewModel.ChapterModel, chapterViewViewModel);
        }
        
        /// <summary>
        /// True only when TaskStatus has the Failed or Cancelled flag set and an error message is
        /// present. For example, a Failed file with an empty message returns false and stays off
        /// the chapter's list.
        /// </summary>
        private bool DoesContainErrorStatus(FileStatusModel fileStatusModel)
        {
            if (((Int32)(fileStatusModel.TaskStatus) & (Int32)(FileTaskStatus.Failed | FileTaskStatus.Cancelled)) > 0 &&
                !String.IsNullOrEmpty(fileStatusModel.ErrorMessage))
            {
                return true;
            }
            return false;
        }
        
        /// <summary>
        /// Keeps list membership matching DoesContainErrorStatus: a file that gains an error status
        /// is added, one that loses it is removed. The Contains checks prevent duplicate entries
        /// and removals of entries that are not there.
        /// </summary>
        private void UpdateChapterViewViewModelFileStatusCollection(FileStatusModel fileStatusModel, FileStatusViewViewModel fileStatusViewViewModel, ChapterModel chapterModel, ChapterViewViewModel chapterViewViewModel)
        {
            if (DoesContainErrorStatus(fileStatusModel))
            {
                if (!chapterViewViewModel.FileStatusViewViewModels.Contains(fileStatusViewViewModel))
                {
                    UiInvokeExtensioncs.Dispatch(() => chapterViewViewModel.FileStatusViewViewModels.Add(fileStatusViewViewModel));
                }
            }
            else
            {
                if (chapterViewViewModel.FileStatusViewViewModels.Contains(fileStatusViewViewModel))
                {
                    UiInvokeExtensioncs.Dispatch(() => chapterViewViewModel.FileStatusViewViewModels.Remove(fileStatusViewViewModel));
                }
            }
        }

        /// <summary>
        /// Starts from Collapsed and becomes Visible only when the chapter is not successful and at
        /// least one of its files has an error status. For example, Successful false with one
        /// Failed file carrying a message gives Visible; Successful true gives Collapsed whatever
        /// the files hold. The loop stops at the first match.
        /// </summary>
        private void UpdateChapterViewViewModelFileStatusCollectionVisibility(ChapterModel chapterModel, ChapterViewViewModel chapterViewViewModel)
        {
            Visibility visibility = Visibility.Collapsed;

            if (!chapterModel.Successful)
            {
                bool containErrorStatus = false;
                foreach (FileStatusModel fileStatusModel in chapterModel.FileStatusModels)
                {
                    if (DoesContainErrorStatus(fileStatusModel))
                    {
                        containErrorStatus = true;
                        break;
                    }
                }

                if (containErrorStatus)
                {
                    visibility = Visibility.Visible;
                }
            }

            UiInvokeExtensioncs.Dispatch(() => chapterViewViewModel.FileStatusViewViewModelsVisibility = visibility);
        }

        /// <summary>
        /// Hands the chapter and its owning record to RecordViewViewModelController so that
        /// record's chapter list can follow the change.
        /// </summary>
        private void UpdateRecordViewViewModelChapterCollection(ChapterModel chapterModel)
        {
            RecordModel recordModel = GetRecordModel(chapterModel);
            services.GetService<RecordViewViewModelController>().UpdateRecordViewViewModelChapterList(chapterModel, recordModel);
        }

        /// <summary>
        /// Hands the owning record to RecordViewViewModelController so its progress can be
        /// recomputed after the chapter's Successful flag changed.
        /// </summary>
        private void UpdateRecordViewViewModelProgress(ChapterModel chapterModel)
        {
            RecordModel recordModel = GetRecordModel(chapterModel);
            services.GetService<RecordViewViewModelController>().UpdateRecordViewViewModelProgress(recordModel);
        }
        #endregion
        
        #region Event Handlers
        /// <summary>
        /// Only Title and Successful are handled; any other property name is ignored. Title is
        /// copied straight to the view model. A change of Successful affects this chapter's
        /// file-list visibility and also the owning record's chapter list and progress.
        /// </summary>
        private void chapterModel_PropertyChanged(object sender, System.ComponentModel.PropertyChangedEventArgs e)
        {
            if (e.PropertyName == "Title")
            {
                ChapterModel chapterModel = sender as ChapterModel;
                ChapterViewViewModel chapterViewViewModel = GetViewModel(chapterModel);
                chapterViewViewModel.Title = chapterModel.Title;
            }
            else if (e.PropertyName == "Successful")
            {
                ChapterModel chapterModel = sender as ChapterModel;
                ChapterViewViewModel chapterViewViewModel = GetViewModel(chapterModel);
                UpdateChapterViewViewModelFileStatusCollectionVisibility(chapterModel, chapterViewViewModel);
                UpdateRecordViewViewModelChapterCollection(chapterModel);
                UpdateRecordViewViewModelProgress(chapterModel);
            }
            else
            {
                // Do nothing.
            }
        }
        
        /// <summary>
        /// Finds the chapter through the reverse map, so the collection must have been registered
        /// by SetViewViewModel; an unknown collection makes the indexer throw KeyNotFoundException.
        /// </summary>
        private void FileStatusModels_CollectionChanged(object sender, System.Collections.Specialized.NotifyCollectionChangedEventArgs e)
        {
            ObservableCollection<FileStatusModel> collection = sender as ObservableCollection<FileStatusModel>;
            ChapterModel chapterModel = chapterModels[collection];
            ChapterViewViewModel chapterViewViewModel = GetViewModel(chapterModel);

            switch (e.Action)
            {
                case System.Collections.Specialized.NotifyCollectionChangedAction.Add:
                    AddNewItems(e.NewItems, chapterModel, chapterViewViewModel);
                    break;

                case System.Collections.Specialized.NotifyCollectionChangedAction.Remove:
                    RemoveOldItems(e.OldItems, chapterViewViewModel);
                    break;

                case System.Collections.Specialized.NotifyCollectionChangedAction.Reset:
                    RemoveAllItems(chapterViewViewModel);
                    break;

                // Replace and Move are ignored, so a replaced file's entry is neither added nor
                // removed here.
                case System.Collections.Specialized.NotifyCollectionChangedAction.Replace:
                case System.Collections.Specialized.NotifyCollectionChangedAction.Move:
                default:
                    // Do nothing.
                    break;
            }
        }
        #endregion
    }
}
