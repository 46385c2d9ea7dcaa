using System;
using System.Collections.Generic;
using System.Collections.ObjectModel;
using System.Collections.Specialized;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Linq;
using System.Windows;
using System.Windows.Input;
using ElvaRia.Upload.Components;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    /// <summary>
    /// Keeps one RecordViewViewModel per RecordModel and keeps it in step with the record: title,
    /// error message, the deletion progress (the share of chapters whose binaries are removed), the
    /// delete command and the list of chapters that still fail, which is shown only for a record in
    /// the Failed list.
    /// </summary>
    internal class RecordViewViewModelController
        : IDisposable, IServiceProvider, IViewModelController
    {
        #region Data
        bool disposed;
        ServiceContainer services;
        int dataAccessToken;
        Dictionary<RecordModel, RecordViewViewModel> viewViewModels;
        /// <summary>
        /// Maps a record's Chapters collection back to its record, because CollectionChanged gives
        /// only the collection as sender.
        /// </summary>
        Dictionary<ObservableCollection<ChapterModel>, RecordModel> recordModels;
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
        ViewModelBase IViewModelController.CreateViewModel(object parameter)
        {
            RecordModel recordModel = parameter as RecordModel;
            if (recordModel == null) throw new ArgumentException("parameter must be of type RecordModel.");
            ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);
            try
            {
                RecordViewViewModel viewViewModel = GetViewModel(recordModel);
                if (viewViewModel == null)
                {
                    viewViewModel = CreateViewModel(recordModel);
                    SetViewViewModel(recordModel, viewViewModel);
                }
                return viewViewModel;
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
            }
        }

        ViewModelBase IViewModelController.GetViewModel(object parameter)
        {
            RecordModel recordModel = parameter as RecordModel;
            if (recordModel == null) throw new ArgumentException("parameter must be of type RecordModel.");
            ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);
            try
            {
                return GetViewModel(recordModel);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
            }
        }

        void IViewModelController.RemoveViewModel(object parameter)
        {
            RecordModel recordModel = parameter as RecordModel;
            if (recordModel == null) throw new ArgumentException("parameter must be of type RecordModel.");
            ThreadSafeAccessor.AcquireAccess(ref dataAccessToken);
            try
            {
                RemoveViewViewModel(recordModel);
            }
            finally
            {
                ThreadSafeAccessor.ReturnAccess(ref dataAccessToken);
            }
        }
        #endregion

        #region RecordViewViewModelController
        public RecordViewViewModelController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            this.dataAccessToken = 0;
            this.viewViewModels = new Dictionary<RecordModel, RecordViewViewModel>();
            this.recordModels = new Dictionary<ObservableCollection<ChapterModel>, RecordModel>();
        }

        ~RecordViewViewModelController()
        {
            Dispose(false);
        }

        /// <summary>
        /// Called when a chapter's Successful flag changes: a chapter that is not successful is
        /// listed under its record, a successful one is taken out.
        /// </summary>
        public void UpdateRecordViewViewModelChapterList(ChapterModel chapterModel, RecordModel recordModel)
        {
            if (chapterModel == null || recordModel == null) return;
            RecordViewViewModel recordViewViewModel = GetViewModel(recordModel);
            if (recordViewViewModel == null) return;
            UpdateChapterCollection(chapterModel, recordViewViewModel);
            UpdateChapterCollectionVisibility(recordModel, recordViewViewModel);
        }

        /// <summary>
        /// Recomputes the deletion progress: successful chapters * 100 / all chapters, 0 for a
        /// record with no chapters. 1 of 4 chapters gives 25.
        /// </summary>
        public void UpdateRecordViewViewModelProgress(RecordModel recordModel)
        {
            if (recordModel == null) return;
            RecordViewViewModel recordViewViewModel = GetViewModel(recordModel);
            if (recordViewViewModel == null) return;
            int progress = GetDeletionProgress(recordModel);
            UiInvokeExtensioncs.Dispatch(() => recordViewViewModel.DeletionProgress = progress);
        }

        internal static int GetDeletionProgress(RecordModel recordModel)
        {
            ChapterModel[] chapters = recordModel.Chapters.ToArray();
            if (chapters.Length == 0) return 0;
            return chapters.Count(c => c.Successful) * 100 / chapters.Length;
        }

        private RecordViewViewModel CreateViewModel(RecordModel recordModel)
        {
            ICommand requestDeleteCommand = services.GetService<RequestDeleteSingleRecordCommand>();
            RecordViewViewModel viewViewModel = new RecordViewViewModel
            {
                Id = recordModel.Id.ToString(),
                Title = recordModel.Title,
                ErrorMessage = recordModel.ErrorMessage,
                DeletionProgress = GetDeletionProgress(recordModel),
                DeleteCommand = requestDeleteCommand,
                RequestDeleteSingleRecordCommand = requestDeleteCommand,
                RequestDeleteSingleRecordCommandToolTip = "Delete the binary content of this video now.",
                RecordModel = recordModel
            };
            UpdateViewTypeVisibility(recordModel, viewViewModel);
            return viewViewModel;
        }

        private RecordViewViewModel GetViewModel(RecordModel recordModel)
        {
            RecordViewViewModel viewViewModel;
            return viewViewModels.TryGetValue(recordModel, out viewViewModel) ? viewViewModel : null;
        }

        /// <summary>
        /// The chapters already on the record are listed at once; later ones arrive through
        /// CollectionChanged.
        /// </summary>
        private void SetViewViewModel(RecordModel recordModel, RecordViewViewModel recordViewViewModel)
        {
            viewViewModels.Add(recordModel, recordViewViewModel);
            recordModel.PropertyChanged += recordModel_PropertyChanged;
            recordModel.Chapters.CollectionChanged += Chapters_CollectionChanged;
            recordModels.Add(recordModel.Chapters, recordModel);
            foreach (ChapterModel chapterModel in recordModel.Chapters.ToArray())
            {
                UpdateChapterCollection(chapterModel, recordViewViewModel);
            }
            UpdateChapterCollectionVisibility(recordModel, recordViewViewModel);
        }

        private void RemoveViewViewModel(RecordModel recordModel)
        {
            if (viewViewModels.ContainsKey(recordModel))
            {
                recordModel.PropertyChanged -= recordModel_PropertyChanged;
                recordModel.Chapters.CollectionChanged -= Chapters_CollectionChanged;
                recordModels.Remove(recordModel.Chapters);
                viewViewModels.Remove(recordModel);
            }
        }

        private void UpdateChapterCollection(ChapterModel chapterModel, RecordViewViewModel recordViewViewModel)
        {
            IViewModelController chapterController = services.GetService<ChapterViewViewModelController>();
            ChapterViewViewModel chapterViewViewModel = chapterController.CreateViewModel(chapterModel) as ChapterViewViewModel;
            if (!chapterModel.Successful)
            {
                if (!recordViewViewModel.ChapterViewViewModels.Contains(chapterViewViewModel))
                    UiInvokeExtensioncs.Dispatch(() => recordViewViewModel.ChapterViewViewModels.Add(chapterViewViewModel));
            }
            else
            {
                if (recordViewViewModel.ChapterViewViewModels.Contains(chapterViewViewModel))
                    UiInvokeExtensioncs.Dispatch(() => recordViewViewModel.ChapterViewViewModels.Remove(chapterViewViewModel));
            }
        }

        /// <summary>
        /// The chapter list and the expander show only for a Failed record with chapters listed;
        /// otherwise the normal row shows.
        /// </summary>
        private void UpdateChapterCollectionVisibility(RecordModel recordModel, RecordViewViewModel recordViewViewModel)
        {
            bool expand = recordModel.ViewType == RecordListViewTypes.Failed && recordViewViewModel.ChapterViewViewModels.Count > 0;
            Visibility expanded = expand ? Visibility.Visible : Visibility.Collapsed;
            Visibility normal = expand ? Visibility.Collapsed : Visibility.Visible;
            UiInvokeExtensioncs.Dispatch(() =>
            {
                recordViewViewModel.ChapterViewViewModelsVisibility = expanded;
                recordViewViewModel.ExpanderViewVisibility = expanded;
                recordViewViewModel.NormalViewVisibility = normal;
            });
        }

        /// <summary>
        /// Ready records show their progress and the delete command, failed ones the delete command
        /// (to retry) and their error, deleted ones neither.
        /// </summary>
        private void UpdateViewTypeVisibility(RecordModel recordModel, RecordViewViewModel recordViewViewModel)
        {
            RecordListViewTypes viewType = recordModel.ViewType;
            Visibility progress = viewType == RecordListViewTypes.ReadyToDelete ? Visibility.Visible : Visibility.Collapsed;
            Visibility delete = (viewType == RecordListViewTypes.ReadyToDelete || viewType == RecordListViewTypes.Failed) ? Visibility.Visible : Visibility.Collapsed;
            Visibility error = string.IsNullOrEmpty(recordModel.ErrorMessage) ? Visibility.Collapsed : Visibility.Visible;
            UiInvokeExtensioncs.Dispatch(() =>
            {
                recordViewViewModel.DeletionProgressVisibility = progress;
                recordViewViewModel.DeleteCommandVisibility = delete;
                recordViewViewModel.ErrorMessageVisibility = error;
            });
        }
        #endregion

        #region Event Handlers
        private void recordModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            RecordModel recordModel = sender as RecordModel;
            RecordViewViewModel recordViewViewModel = GetViewModel(recordModel);
            if (recordViewViewModel == null) return;
            switch (e.PropertyName)
            {
                case "Title":
                    recordViewViewModel.Title = recordModel.Title;
                    break;
                case "ErrorMessage":
                    recordViewViewModel.ErrorMessage = recordModel.ErrorMessage;
                    UpdateViewTypeVisibility(recordModel, recordViewViewModel);
                    break;
                case "ViewType":
                    UpdateViewTypeVisibility(recordModel, recordViewViewModel);
                    UpdateChapterCollectionVisibility(recordModel, recordViewViewModel);
                    break;
            }
        }

        private void Chapters_CollectionChanged(object sender, NotifyCollectionChangedEventArgs e)
        {
            RecordModel recordModel;
            if (!recordModels.TryGetValue((ObservableCollection<ChapterModel>)sender, out recordModel)) return;
            RecordViewViewModel recordViewViewModel = GetViewModel(recordModel);
            IViewModelController chapterController = services.GetService<ChapterViewViewModelController>();
            switch (e.Action)
            {
                case NotifyCollectionChangedAction.Add:
                    foreach (ChapterModel chapterModel in e.NewItems.Cast<ChapterModel>().ToArray())
                        UpdateChapterCollection(chapterModel, recordViewViewModel);
                    break;
                case NotifyCollectionChangedAction.Remove:
                    foreach (ChapterModel chapterModel in e.OldItems.Cast<ChapterModel>().ToArray())
                    {
                        ChapterViewViewModel chapterViewViewModel = chapterController.GetViewModel(chapterModel) as ChapterViewViewModel;
                        if (chapterViewViewModel != null && recordViewViewModel.ChapterViewViewModels.Contains(chapterViewViewModel))
                            UiInvokeExtensioncs.Dispatch(() => recordViewViewModel.ChapterViewViewModels.Remove(chapterViewViewModel));
                    }
                    break;
                case NotifyCollectionChangedAction.Reset:
                    UiInvokeExtensioncs.Dispatch(() => recordViewViewModel.ChapterViewViewModels.Clear());
                    break;
            }
            UpdateChapterCollectionVisibility(recordModel, recordViewViewModel);
            UpdateRecordViewViewModelProgress(recordModel);
        }
        #endregion
    }
}
