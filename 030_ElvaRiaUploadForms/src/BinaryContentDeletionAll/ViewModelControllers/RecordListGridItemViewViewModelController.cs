/*
 * Builds one cached row view model per pair of record list type and library record, and keeps
 * those rows in step with the record model, the removal run and chapter deletions.
 * IViewModelController.CreateViewModel checks the cache first. On a miss it builds the row, which
 * also asks the chapter grid controller for a nested view model, and registers it, attaching
 * handlers to the row's and the model's PropertyChanged. The constructor subscribes to
 * record-level events of ILibraryDataRemover and chapter-level events of IDeletionProcessor. When
 * a record starts, its visible rows join processingViewModels, the deletion state's
 * CurrentChapterId drives their progress, and completion or abort refreshes them and drops them
 * from that list. Selection flows both ways between row IsChecked and model Selected, and equality
 * checks stop the echo.
 */
using ElvaRia.Library.Components;
using ElvaRia.Library.Components.Client;
using ElvaRia.Library.Components.Host;
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Linq;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;
using System.Windows;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModelControllers
{
    /// <summary>
    /// Lookups made through this instance go to its own ServiceContainer, which passes requests it
    /// cannot answer to the provider given to the constructor.
    /// </summary>
    class RecordListGridItemViewViewModelController : IDisposable, IServiceProvider, IViewModelController
    {

        /// <summary>
        /// Key handed through IViewModelController as an object and cast directly, so passing any
        /// other type throws InvalidCastException. The pair of list type and record identifies
        /// exactly one cached row.
        /// </summary>
        public class Parameter
        {
            public RecordListTypes RecordListType { get; set; }
            public LibraryRecordModel LibraryRecordModel { get; set; }
        }

        /// <summary>
        /// Set once Dispose(Boolean) has run, so a second Dispose call or the finalizer does
        /// nothing more.
        /// </summary>
        private Boolean disposed;
        /// <summary>
        /// Container chained to the parent provider. Services not registered here are resolved from
        /// the parent.
        /// </summary>
        private ServiceContainer services;
        /// <summary>
        /// The outer keys are the four list types filled in by the constructor, so indexing with
        /// any other RecordListTypes value throws KeyNotFoundException. Each inner dictionary maps
        /// a record model to its row, so one record can have up to four rows, one per list.
        /// </summary>
        private Dictionary<RecordListTypes, Dictionary<LibraryRecordModel, RecordListGridItemViewViewModel>> viewModels;
        /// <summary>
        /// Rows whose record is currently being removed and which are visible in their list. Filled
        /// at RecordProcessStarted and emptied by record Id at completion or abort. Progress and
        /// chapter events only touch rows in this list.
        /// </summary>
        private List<RecordListGridItemViewViewModel> processingViewModels;
        /// <summary>
        /// Models that already have model_PropertyChanged attached, so a record shown in several
        /// lists is subscribed once rather than once per row.
        /// </summary>
        private List<LibraryRecordModel> registeredModels;

        #region Dispose

        ~RecordListGridItemViewViewModelController()
        {
            // Dispose(Boolean) does the same work whatever the flag, so the finalizer path also
            // disposes the container.
            Dispose(false);
        }

        public void Dispose()
        {
            Dispose(true);
            // After an explicit dispose the finalizer is skipped, since the work is already done.
            GC.SuppressFinalize(this);
        }

        protected virtual void Dispose(Boolean disposing)
        {
            if (!disposed)
            {
                // Exceptions from disposing the container are swallowed, so disposed is still set
                // and later calls return at once.
                try
                {
                    this.services.Dispose();
                }
                catch
                {

                }

                disposed = true;
            }
        }

        #endregion

        #region IServiceProvider

        /// <summary>
        /// Explicit implementation: callers reach it only through the IServiceProvider interface.
        /// It returns null rather than throwing when no container exists.
        /// </summary>
        Object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
            {
                return services.GetService(serviceType);
            }
            else
            {
                return null;
            }
        }

        #endregion

        #region IViewModelController

        /// <summary>
        /// Get-or-create: repeated calls with the same type and record return the same instance.
        /// Registration runs only on a miss, so handlers are attached once per row.
        /// </summary>
        ViewModelBase IViewModelController.CreateViewModel(object parameter)
        {
            Parameter para = (Parameter)parameter;
            RecordListGridItemViewViewModel viewModel = GetViewModel(para);
            if (viewModel == null)
            {
                viewModel = CreateViewModel(para);
                RegisterViewModel(para, viewModel);
            }
            return viewModel;
        }

        /// <summary>
        /// Returns null when no row is cached for the pair and never creates one.
        /// </summary>
        ViewModelBase IViewModelController.GetViewModel(object parameter)
        {
            Parameter para = (Parameter)parameter;
            return GetViewModel(para);
        }

        /// <summary>
        /// Removing a pair without a row does nothing. The check avoids the KeyNotFoundException
        /// that UnregisterViewModel's indexer would throw.
        /// </summary>
        void IViewModelController.RemoveViewModel(object parameter)
        {
            Parameter para = (Parameter)parameter;
            if (GetViewModel(para) != null)
            {
                UnregisterViewModel(para);
            }
        }

        #endregion

        /// <summary>
        /// The parent provider must supply ILibraryDataRemover, and HostServiceContext must be
        /// resolvable through this controller's container or its parent. Otherwise the calls below
        /// fail on a null reference.
        /// </summary>
        public RecordListGridItemViewViewModelController(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
            // All four inner dictionaries are created up front, so every later lookup by list type
            // finds a dictionary instead of throwing.
            viewModels = new Dictionary<RecordListTypes, Dictionary<LibraryRecordModel, RecordListGridItemViewViewModel>>() {
                {RecordListTypes.All, new Dictionary<LibraryRecordModel, RecordListGridItemViewViewModel>()},
                {RecordListTypes.Failed, new Dictionary<LibraryRecordModel, RecordListGridItemViewViewModel>()},
                {RecordListTypes.Pending, new Dictionary<LibraryRecordModel, RecordListGridItemViewViewModel>()},
                {RecordListTypes.Removed, new Dictionary<LibraryRecordModel, RecordListGridItemViewViewModel>()}
            };
            processingViewModels = new List<RecordListGridItemViewViewModel>();
            registeredModels = new List<LibraryRecordModel>();

            // Remover events drive the record-level lifecycle. Process start and finish toggle the
            // select option on every row. Record start, completion and abort manage
            // processingViewModels and the progress display.
            ILibraryDataRemover libraryDataRemover = parentProvider.GetService<ILibraryDataRemover>();
            libraryDataRemover.ProcessStarted += new EventHandler<LibraryDataRemoverEventArgs>(libraryDataRemover_ProcessStarted);
            libraryDataRemover.ProcessCompleted += new EventHandler<LibraryDataRemoverEventArgs>(libraryDataRemover_ProcessCompleted);
            libraryDataRemover.ProcessAborted += new EventHandler<LibraryDataRemoverEventArgs>(libraryDataRemover_ProcessAborted);
            libraryDataRemover.RecordProcessStarted += new EventHandler<LibraryDataRemoverEventArgs>(libraryDataRemover_RecordProcessStarted);
            libraryDataRemover.RecordProcessCompleted += new EventHandler<LibraryDataRemoverEventArgs>(libraryDataRemover_RecordProcessCompleted);
            libraryDataRemover.RecordProcessAborted += new EventHandler<LibraryDataRemoverEventArgs>(libraryDataRemover_RecordProcessAborted);

            // Resolved through this controller's own container, which falls back to the parent.
            // The deletion processor's chapter events only refresh nested chapter grids of rows
            // being processed.
            HostServiceContext context = this.GetService<HostServiceContext>();
            IDeletionProcessor thumbnailProcessor = context.DeletionProcessorServiceProvider.Value.GetService<IDeletionProcessor>();
            thumbnailProcessor.RecordChapterDeletionStarted += new EventHandler<DeletionProcessEventArgs>(deletionProcessor_RecordChapterDeletionStarted);
            thumbnailProcessor.RecordChapterDeletionCompleted += new EventHandler<DeletionProcessEventArgs>(deletionProcessor_RecordChapterDeletionCompleted);
            thumbnailProcessor.RecordChapterDeletionAborted += new EventHandler<DeletionProcessEventArgs>(deletionProcessor_RecordChapterDeletionAborted);
        }

        /// <summary>
        /// Records marked for auto-removal never show their chapter grid. Otherwise the grid is
        /// visible only when the displayer reports details expanded for this list and record.
        /// Example: AutoRemoval false and details expanded gives Visible; AutoRemoval true gives
        /// Collapsed whatever the expansion.
        /// </summary>
        private Visibility GetRecordListChapterGridViewViewModelVisibility(RecordListTypes recordListType, LibraryRecordModel libraryRecordModel)
        {
            if (libraryRecordModel.AutoRemoval)
            {
                return Visibility.Collapsed;
            }

            IRecordListDisplayer recordListDisplayer = this.GetService<IRecordListDisplayer>();

            //check expansion
            if (!recordListDisplayer.AreDetailsVisible(recordListType, libraryRecordModel))
            {
                return Visibility.Collapsed;
            }

            return Visibility.Visible;
        }

        /// <summary>
        /// Builds a fresh row from the model's current state. Selected is nullable, so the checkbox
        /// can start in an indeterminate state.
        /// </summary>
        private RecordListGridItemViewViewModel CreateViewModel(Parameter para)
        {
            IRecordListDisplayer recordListDisplayer = this.GetService<IRecordListDisplayer>();
            RecordListTypes recordListType = para.RecordListType;
            LibraryRecordModel libraryRecordModel = para.LibraryRecordModel;
            String title = libraryRecordModel.Title;
            Boolean? isChecked = libraryRecordModel.Selected;
            // Starts enabled; UpdateSelectOption changes it on every cached row when a removal run
            // starts or finishes.
            Boolean isSelectOptionEnabled = true;
            // Checkbox visibility comes from whether the displayer allows checking this record in
            // this list.
            Visibility checkboxVisibility = TextUtil.GetCheckboxVisibility(recordListDisplayer.IsCheckable(recordListType, libraryRecordModel));
            String errorMessage = TextUtil.GetErrorMessage(recordListType, libraryRecordModel);
            // The error line and the message line are each shown exactly when their text is
            // non-empty; null or empty text collapses them.
            Visibility errorMessageVisibility = String.IsNullOrEmpty(errorMessage) ? Visibility.Collapsed : Visibility.Visible;

            String message = TextUtil.GetMessage(recordListType, libraryRecordModel);
            Visibility messageVisibility = String.IsNullOrEmpty(message) ? Visibility.Collapsed : Visibility.Visible;

            // Progress starts at zero and hidden; only record process events show the bar.
            Double progress = 0;
            Visibility progressVisibility = Visibility.Collapsed;

            // Size is the sum of the chapters' approximate sizes, so a record with no chapters
            // gets 0. The number is printed with default Double formatting for the current
            // culture, followed by the unit.
            Int64 approximateSize = libraryRecordModel.LibraryChapterModels.Sum(lcm => lcm.ApproximateSize);
            Double displaySizeValue = 0;
            String displaySizeUnit = null;
            TextUtil.ConvertSizeToUnit(approximateSize, out displaySizeValue, out displaySizeUnit);
            String displaySize = String.Format("{0} {1}", displaySizeValue, displaySizeUnit);

            // The nested chapter grid model comes from the chapter grid controller found through
            // this provider, keyed by the same list type and record as this row.
            RecordListChapterGridViewViewModel recordListChapterGridViewViewModel = (RecordListChapterGridViewViewModel)((IViewModelController)this.GetService<RecordListChapterGridViewViewModelController>()).CreateViewModel(new RecordListChapterGridViewViewModelController.Parameter()
            {
                LibraryRecordModel = libraryRecordModel,
                RecordListType = recordListType
            });
            Visibility recordListChapterGridViewViewModelVisibility = GetRecordListChapterGridViewViewModelVisibility(recordListType, libraryRecordModel);

            return new RecordListGridItemViewViewModel()
            {
                ApproximateSize = approximateSize,
                CheckboxVisibility = checkboxVisibility,
                DisplaySize = displaySize,
                ErrorMessage = errorMessage,
                ErrorMessageVisibility = errorMessageVisibility,
                IsChecked = isChecked,
                IsSelectOptionEnabled = isSelectOptionEnabled,
                LibraryRecordModel = libraryRecordModel,
                Message = message,
                MessageVisibility = messageVisibility,
                Progress = progress,
                ProgressVisibility = progressVisibility,
                RecordListType = recordListType,
                RecordListChapterGridViewViewModel = recordListChapterGridViewViewModel,
                RecordListChapterGridViewViewModelVisibility = recordListChapterGridViewViewModelVisibility,
                Title = title
            };
        }

        /// <summary>
        /// Indexing by list type throws for a type outside the four set up in the constructor. An
        /// unknown record gives null.
        /// </summary>
        private RecordListGridItemViewViewModel GetViewModel(Parameter para)
        {
            RecordListTypes recordListType = para.RecordListType;
            LibraryRecordModel libraryRecordModel = para.LibraryRecordModel;
            Dictionary<LibraryRecordModel, RecordListGridItemViewViewModel> recordViewModelDictionary = viewModels[recordListType];
            if (recordViewModelDictionary.ContainsKey(libraryRecordModel))
            {
                return recordViewModelDictionary[libraryRecordModel];
            }
            else
            {
                return null;
            }
        }

        /// <summary>
        /// Dictionary.Add throws ArgumentException if the pair already has a row; the create path
        /// only calls this after GetViewModel returned null.
        /// </summary>
        private void RegisterViewModel(Parameter para, RecordListGridItemViewViewModel viewModel)
        {
            RecordListTypes recordListType = para.RecordListType;
            LibraryRecordModel libraryRecordModel = para.LibraryRecordModel;
            Dictionary<LibraryRecordModel, RecordListGridItemViewViewModel> recordViewModelDictionary = viewModels[recordListType];
            recordViewModelDictionary.Add(libraryRecordModel, viewModel);

            viewModel.PropertyChanged += new PropertyChangedEventHandler(viewModel_PropertyChanged);

            // Subscribes each model once, however many lists show it.
            if (!registeredModels.Contains(libraryRecordModel))
            {
                libraryRecordModel.PropertyChanged += new PropertyChangedEventHandler(model_PropertyChanged);
                registeredModels.Add(libraryRecordModel);
            }
        }

        /// <summary>
        /// Precondition: a row exists for the pair, or the indexer throws. A new delegate with the
        /// same target and method removes the earlier subscription, because delegates compare by
        /// target and method. The model's handler and registeredModels are left as they are.
        /// </summary>
        private void UnregisterViewModel(Parameter para)
        {
            RecordListTypes recordListType = para.RecordListType;
            LibraryRecordModel libraryRecordModel = para.LibraryRecordModel;
            Dictionary<LibraryRecordModel, RecordListGridItemViewViewModel> recordViewModelDictionary = viewModels[recordListType];
            recordViewModelDictionary[libraryRecordModel].PropertyChanged -= new PropertyChangedEventHandler(viewModel_PropertyChanged);
            recordViewModelDictionary.Remove(libraryRecordModel);
        }

        /// <summary>
        /// Turns the 1-based position of the chapter with the given Id into a percentage of the
        /// chapter count. Example: 4 chapters with the Id matching the third gives counter 3, which
        /// is 75. With no match the counter ends at count plus one and is clamped, for example 5
        /// chapters gives 120, then 100. A non-positive Id or an empty chapter list gives 0.
        /// </summary>
        private double GetProgress(LibraryRecordModel model, Int32 chapterId)
        {
            if (chapterId <= 0)
            {
                return 0;
            }
            Int32 totalChapters = model.LibraryChapterModels.Count;
            if (totalChapters <= 0)
            {
                return 0;
            }
            Int32 counter = 1;
            foreach (LibraryChapterModel libraryChapterModel in model.LibraryChapterModels)
            {
                if (libraryChapterModel.Id == chapterId)
                {
                    break;
                }
                counter++;
            }
            // 100d forces floating-point division, so 1 of 3 gives 33.33… rather than 0.
            Double progress = counter * 100d / totalChapters;

            if (progress > 100)
            {
                progress = 100;
            }
            return progress;
        }

        /// <summary>
        /// Runs over every row in processingViewModels and looks the chapter Id up in each row's
        /// own model.
        /// </summary>
        private void UpdateAfterLibraryContentDeletionStateCurrentChapterId(LibraryContentDeletionState libraryContentDeletionState)
        {
            Int32 chapterId = libraryContentDeletionState.CurrentChapterId;

            foreach (RecordListGridItemViewViewModel recordListGridItemViewViewModel in processingViewModels)
            {
                LibraryRecordModel libraryRecordModel = recordListGridItemViewViewModel.LibraryRecordModel;

                Double progress = GetProgress(libraryRecordModel, chapterId);
                // Rounding is to whole percent with Math.Round's default to-even rule. So a record
                // with 200 or more chapters gives 0 at its first chapter (100/200 = 0.5, rounded
                // to 0) and falls into the else branch.
                progress = Math.Round(progress, 0);

                // A positive value shows the bar and clears the message. A zero value hides the
                // bar and shows the deletion state's own message instead.
                if (progress > 0)
                {
                    recordListGridItemViewViewModel.Progress = progress;
                    recordListGridItemViewViewModel.ProgressVisibility = Visibility.Visible;
                    recordListGridItemViewViewModel.Message = String.Empty;
                }
                else
                {
                    recordListGridItemViewViewModel.Progress = 0;
                    recordListGridItemViewViewModel.ProgressVisibility = Visibility.Collapsed;
                    recordListGridItemViewViewModel.Message = libraryContentDeletionState.Message;
                }
            }
        }

        /// <summary>
        /// Attached at RecordProcessStarted and detached at completion or abort; only
        /// CurrentChapterId changes are acted on.
        /// </summary>
        private void libraryContentDeletionState_PropertyChanged(Object sender, PropertyChangedEventArgs e)
        {
            LibraryContentDeletionState libraryContentDeletionState = (LibraryContentDeletionState)sender;
            String propertyName = e.PropertyName;
            switch (propertyName)
            {
                case "CurrentChapterId":
                    UpdateAfterLibraryContentDeletionStateCurrentChapterId(libraryContentDeletionState);
                    break;
            }
        }

        /// <summary>
        /// For each list holding a row for the record, the old error text is cleared. That happens
        /// even for rows that are not visible, but only rows visible in their list join the
        /// processing list.
        /// </summary>
        private void AddViewModelsToProcessingList(LibraryRecordModel model)
        {
            IRecordListDisplayer recordListDisplayer = this.GetService<IRecordListDisplayer>();
            foreach (var pair1 in viewModels)
            {
                RecordListTypes recordListType = pair1.Key;
                Dictionary<LibraryRecordModel, RecordListGridItemViewViewModel> dictionary = pair1.Value;
                if (dictionary.ContainsKey(model))
                {
                    RecordListGridItemViewViewModel recordListGridItemViewViewModel = dictionary[model];
                    Boolean visible = recordListDisplayer.IsVisible(recordListType, model);

                    recordListGridItemViewViewModel.ErrorMessage = String.Empty;
                    if (visible)
                    {
                        processingViewModels.Add(recordListGridItemViewViewModel);
                    }
                }
            }
        }

        /// <summary>
        /// Matches by record Id rather than row instance. ToList snapshots the matches, so removing
        /// from the list while iterating does not throw InvalidOperationException.
        /// </summary>
        private void RemoveViewModelsFromProcessingList(LibraryRecordModel model)
        {
            Int32 recordId = model.Id;
            foreach (var processingRecordViewModel in processingViewModels.Where(lrtnvvm => lrtnvvm.LibraryRecordModel.Id == recordId).ToList())
            {
                processingViewModels.Remove(processingRecordViewModel);
            }
        }

        /// <summary>
        /// Applies to every cached row in all four lists, not only rows being processed.
        /// </summary>
        private void UpdateSelectOption(Boolean enabled)
        {
            foreach (var pair1 in viewModels)
            {
                Dictionary<LibraryRecordModel, RecordListGridItemViewViewModel> dictionary = pair1.Value;
                foreach (var pair2 in dictionary)
                {
                    RecordListGridItemViewViewModel recordListGridItemViewViewModel = pair2.Value;
                    recordListGridItemViewViewModel.IsSelectOptionEnabled = enabled;
                }
            }
        }

        private void libraryDataRemover_ProcessStarted(Object sender, LibraryDataRemoverEventArgs e)
        {
            // The select option is disabled for the whole run; both completion and abort enable it
            // again.
            UpdateSelectOption(false);
        }

        private void libraryDataRemover_ProcessCompleted(Object sender, LibraryDataRemoverEventArgs e)
        {
            UpdateSelectOption(true);
        }

        private void libraryDataRemover_ProcessAborted(Object sender, LibraryDataRemoverEventArgs e)
        {
            UpdateSelectOption(true);
        }

        /// <summary>
        /// Subscribes to the deletion state before adding rows, then resets every row currently in
        /// processingViewModels. Each row gets a zero, visible bar with both message lines hidden,
        /// and its chapter grid visibility is recomputed and refreshed.
        /// </summary>
        private void libraryDataRemover_RecordProcessStarted(Object sender, LibraryDataRemoverEventArgs e)
        {
            RecordListGridViewViewModelController recordListGridViewViewModelViewModelController = this.GetService<RecordListGridViewViewModelController>();
            LibraryContentDeletionState libraryContentDeletionState = e.LibraryContentDeletionState;
            LibraryRecordModel libraryRecordModel = e.LibraryRecordModel;

            libraryContentDeletionState.PropertyChanged += new PropertyChangedEventHandler(libraryContentDeletionState_PropertyChanged);
            AddViewModelsToProcessingList(libraryRecordModel);

            foreach (RecordListGridItemViewViewModel viewModel in processingViewModels)
            {
                LibraryRecordModel model = viewModel.LibraryRecordModel;
                RecordListTypes viewModelRecordListType = viewModel.RecordListType;

                viewModel.Progress = 0;
                viewModel.ProgressVisibility = Visibility.Visible;
                viewModel.MessageVisibility = Visibility.Collapsed;
                viewModel.ErrorMessageVisibility = Visibility.Collapsed;

                Visibility recordListChapterGridViewViewModelVisibility = GetRecordListChapterGridViewViewModelVisibility(viewModelRecordListType, model);
                viewModel.RecordListChapterGridViewViewModelVisibility = recordListChapterGridViewViewModelVisibility;

                viewModel.RecordListChapterGridViewViewModel.RefreshViewSafe();
            }
        }

        /// <summary>
        /// Every processing row is set to 100 and its bar hidden. The message and error text are
        /// recomputed from the event's record, and then that record's rows leave the processing
        /// list. The deletion state handler is detached with an equal delegate, so later chapter
        /// changes no longer reach this controller.
        /// </summary>
        private void libraryDataRemover_RecordProcessCompleted(Object sender, LibraryDataRemoverEventArgs e)
        {
            IRecordListDisplayer recordListDisplayer = this.GetService<IRecordListDisplayer>();
            RecordListGridViewViewModelController recordListGridViewViewModelViewModelController = this.GetService<RecordListGridViewViewModelController>();
            LibraryContentDeletionState libraryContentDeletionState = e.LibraryContentDeletionState;
            LibraryRecordModel libraryRecordModel = e.LibraryRecordModel;

            foreach (RecordListGridItemViewViewModel viewModel in processingViewModels)
            {
                LibraryRecordModel model = viewModel.LibraryRecordModel;
                RecordListTypes viewModelRecordListType = viewModel.RecordListType;

                viewModel.Progress = 100;
                viewModel.ProgressVisibility = Visibility.Collapsed;
                viewModel.Message = TextUtil.GetMessage(viewModelRecordListType, libraryRecordModel);
                viewModel.ErrorMessage = TextUtil.GetErrorMessage(viewModelRecordListType, libraryRecordModel);

                Visibility recordListChapterGridViewViewModelVisibility = GetRecordListChapterGridViewViewModelVisibility(viewModelRecordListType, model);
                viewModel.RecordListChapterGridViewViewModelVisibility = recordListChapterGridViewViewModelVisibility;
                viewModel.RecordListChapterGridViewViewModel.RefreshViewSafe();
            }
            RemoveViewModelsFromProcessingList(libraryRecordModel);
            libraryContentDeletionState.PropertyChanged -= new PropertyChangedEventHandler(libraryContentDeletionState_PropertyChanged);
        }

        /// <summary>
        /// Same as completion except that Progress keeps its last value; only the bar is hidden.
        /// </summary>
        private void libraryDataRemover_RecordProcessAborted(Object sender, LibraryDataRemoverEventArgs e)
        {
            IRecordListDisplayer recordListDisplayer = this.GetService<IRecordListDisplayer>();
            RecordListGridViewViewModelController recordListGridViewViewModelViewModelController = this.GetService<RecordListGridViewViewModelController>();
            LibraryContentDeletionState libraryContentDeletionState = e.LibraryContentDeletionState;
            LibraryRecordModel libraryRecordModel = e.LibraryRecordModel;

            foreach (RecordListGridItemViewViewModel viewModel in processingViewModels)
            {
                LibraryRecordModel model = viewModel.LibraryRecordModel;
                RecordListTypes viewModelRecordListType = viewModel.RecordListType;

                viewModel.ProgressVisibility = Visibility.Collapsed;
                viewModel.Message = TextUtil.GetMessage(viewModelRecordListType, libraryRecordModel);
                viewModel.ErrorMessage = TextUtil.GetErrorMessage(viewModelRecordListType, libraryRecordModel);

                Visibility recordListChapterGridViewViewModelVisibility = GetRecordListChapterGridViewViewModelVisibility(viewModelRecordListType, model);
                viewModel.RecordListChapterGridViewViewModelVisibility = recordListChapterGridViewViewModelVisibility;
                viewModel.RecordListChapterGridViewViewModel.RefreshViewSafe();
            }
            RemoveViewModelsFromProcessingList(libraryRecordModel);
            libraryContentDeletionState.PropertyChanged -= new PropertyChangedEventHandler(libraryContentDeletionState_PropertyChanged);
        }

        /// <summary>
        /// Pushes the row's IsChecked to the model only when they differ. The model's Selected
        /// change then reaches UpdateAfterModelSelected, which copies the value to the record's
        /// rows in other lists. The equality checks on both sides end the round trip.
        /// </summary>
        private void UpdateAfterViewModelSelected(RecordListGridItemViewViewModel viewModel)
        {
            Boolean? viewModelIsChecked = viewModel.IsChecked;
            LibraryRecordModel libraryRecordModel = viewModel.LibraryRecordModel;
            Boolean? libraryRecordModelIsChecked = libraryRecordModel.Selected;
            if (libraryRecordModelIsChecked != viewModelIsChecked)
            {
                libraryRecordModel.Selected = viewModelIsChecked;
            }
        }

        /// <summary>
        /// Only IsChecked changes are forwarded; other row property changes are ignored.
        /// </summary>
        private void viewModel_PropertyChanged(Object sender, PropertyChangedEventArgs e)
        {
            RecordListGridItemViewViewModel viewModel = (RecordListGridItemViewViewModel)sender;
            String propertyName = e.PropertyName;
            switch (propertyName)
            {
                case "IsChecked":
                    UpdateAfterViewModelSelected(viewModel);
                    break;
            }
        }

        /// <summary>
        /// Copies the model's selection to each row of this record across all lists, skipping rows
        /// that already match so no extra change notifications fire.
        /// </summary>
        private void UpdateAfterModelSelected(LibraryRecordModel libraryRecordModel)
        {
            Boolean? modelIsChecked = libraryRecordModel.Selected;

            foreach (var pair1 in viewModels)
            {
                Dictionary<LibraryRecordModel, RecordListGridItemViewViewModel> dictionary = pair1.Value;
                if (dictionary.ContainsKey(libraryRecordModel))
                {
                    RecordListGridItemViewViewModel viewModel = dictionary[libraryRecordModel];
                    Boolean? viewModelIsChecked = viewModel.IsChecked;
                    if (viewModelIsChecked != modelIsChecked)
                    {
                        viewModel.IsChecked = modelIsChecked;
                    }
                }
            }
        }

        /// <summary>
        /// On a BeingRemoved change, the error line is shown when RemovalFailed is set and the
        /// message line otherwise, and the bar is always hidden. Checkbox and chapter grid
        /// visibility are then recomputed for each list.
        /// </summary>
        private void UpdateAfterModelBeingRemoved(LibraryRecordModel libraryRecordModel)
        {
            Boolean beingRemoved = libraryRecordModel.BeingRemoved;

            IRecordListDisplayer recordListDisplayer = this.GetService<IRecordListDisplayer>();
            foreach (var pair1 in viewModels)
            {
                RecordListTypes recordListType = pair1.Key;
                Dictionary<LibraryRecordModel, RecordListGridItemViewViewModel> dictionary = pair1.Value;
                if (dictionary.ContainsKey(libraryRecordModel))
                {
                    RecordListGridItemViewViewModel viewModel = dictionary[libraryRecordModel];

                    if (libraryRecordModel.RemovalFailed)
                    {
                        viewModel.ErrorMessageVisibility = Visibility.Visible;
                        viewModel.MessageVisibility = Visibility.Collapsed;
                        viewModel.ProgressVisibility = Visibility.Collapsed;
                    }
                    else
                    {
                        viewModel.ErrorMessageVisibility = Visibility.Collapsed;
                        viewModel.MessageVisibility = Visibility.Visible;
                        viewModel.ProgressVisibility = Visibility.Collapsed;
                    }

                    Boolean? isCheckable = recordListDisplayer.IsCheckable(recordListType, libraryRecordModel);
                    viewModel.CheckboxVisibility = TextUtil.GetCheckboxVisibility(isCheckable);

                    Visibility recordListChapterGridViewViewModelVisibility = GetRecordListChapterGridViewViewModelVisibility(recordListType, libraryRecordModel);
                    viewModel.RecordListChapterGridViewViewModelVisibility = recordListChapterGridViewViewModelVisibility;
                }
            }
        }

        /// <summary>
        /// When RemovalFailed is true, the error text is refreshed. A record still being removed
        /// shows only the bar; one that is no longer being removed shows only the error. In either
        /// case the chapter grid visibility is recomputed and refreshed.
        /// </summary>
        private void UpdateAfterModelRemovalFailed(LibraryRecordModel libraryRecordModel)
        {
            Boolean removalFailed = libraryRecordModel.RemovalFailed;

            foreach (var pair1 in viewModels)
            {
                RecordListTypes recordListType = pair1.Key;
                Dictionary<LibraryRecordModel, RecordListGridItemViewViewModel> dictionary = pair1.Value;
                if (dictionary.ContainsKey(libraryRecordModel))
                {
                    RecordListGridItemViewViewModel viewModel = dictionary[libraryRecordModel];
                    if (removalFailed)
                    {
                        String errorMessage = TextUtil.GetErrorMessage(recordListType, libraryRecordModel);
                        viewModel.ErrorMessage = errorMessage;
                        Boolean beingRemoved = libraryRecordModel.BeingRemoved;
                        if (beingRemoved)
                        {
                            viewModel.ErrorMessageVisibility = Visibility.Collapsed;
                            viewModel.MessageVisibility = Visibility.Collapsed;
                            viewModel.ProgressVisibility = Visibility.Visible;
                        }
                        else
                        {
                            viewModel.ErrorMessageVisibility = Visibility.Visible;
                            viewModel.MessageVisibility = Visibility.Collapsed;
                            viewModel.ProgressVisibility = Visibility.Collapsed;
                        }
                    }
                    Visibility recordListChapterGridViewViewModelVisibility = GetRecordListChapterGridViewViewModelVisibility(recordListType, libraryRecordModel);
                    viewModel.RecordListChapterGridViewViewModelVisibility = recordListChapterGridViewViewModelVisibility;
                    viewModel.RecordListChapterGridViewViewModel.RefreshViewSafe();
                }
            }
        }

        /// <summary>
        /// Only a change to true updates rows: the message text is recomputed and becomes the only
        /// visible line. A change to false leaves rows as they are.
        /// </summary>
        private void UpdateAfterModelRemoved(LibraryRecordModel libraryRecordModel)
        {
            Boolean removed = libraryRecordModel.Removed;

            foreach (var pair1 in viewModels)
            {
                RecordListTypes recordListType = pair1.Key;
                Dictionary<LibraryRecordModel, RecordListGridItemViewViewModel> dictionary = pair1.Value;
                if (dictionary.ContainsKey(libraryRecordModel))
                {
                    RecordListGridItemViewViewModel viewModel = dictionary[libraryRecordModel];

                    if (removed)
                    {
                        String message = TextUtil.GetMessage(recordListType, libraryRecordModel);
                        viewModel.Message = message;
                        viewModel.ErrorMessageVisibility = Visibility.Collapsed;
                        viewModel.MessageVisibility = Visibility.Visible;
                        viewModel.ProgressVisibility = Visibility.Collapsed;
                    }
                }
            }
        }

        /// <summary>
        /// Dispatches model changes by property name; names not listed here are ignored.
        /// </summary>
        private void model_PropertyChanged(Object sender, PropertyChangedEventArgs e)
        {
            LibraryRecordModel libraryRecordModel = (LibraryRecordModel)sender;
            String propertyName = e.PropertyName;
            switch (propertyName)
            {
                case "Selected":
                    UpdateAfterModelSelected(libraryRecordModel);
                    break;
                case "BeingRemoved":
                    UpdateAfterModelBeingRemoved(libraryRecordModel);
                    break;
                case "RemovalFailed":
                    UpdateAfterModelRemovalFailed(libraryRecordModel);
                    break;
                case "Removed":
                    UpdateAfterModelRemoved(libraryRecordModel);
                    break;
            }
        }

        /// <summary>
        /// Chapter start needs no row change.
        /// </summary>
        private void deletionProcessor_RecordChapterDeletionStarted(object sender, DeletionProcessEventArgs e)
        {

        }

        /// <summary>
        /// Refreshes the chapter grid of each processing row whose record Id matches the event.
        /// Rows not in processingViewModels are not touched.
        /// </summary>
        private void deletionProcessor_RecordChapterDeletionCompleted(object sender, DeletionProcessEventArgs e)
        {
            IRecordListDisplayer recordListDisplayer = this.GetService<IRecordListDisplayer>();

            Int32 recordId = e.RecordId;

            foreach (RecordListGridItemViewViewModel viewModel in processingViewModels)
            {
                if (viewModel.LibraryRecordModel.Id == recordId)
                {
                    LibraryRecordModel model = viewModel.LibraryRecordModel;
                    RecordListTypes viewModelStatus = viewModel.RecordListType;
                    Visibility recordListChapterGridViewViewModelVisibility = GetRecordListChapterGridViewViewModelVisibility(viewModelStatus, model);
                    viewModel.RecordListChapterGridViewViewModelVisibility = recordListChapterGridViewViewModelVisibility;
                    viewModel.RecordListChapterGridViewViewModel.RefreshViewSafe();
                }

            }
        }

        /// <summary>
        /// Same refresh as chapter completion, so an aborted chapter's grid reflects its current
        /// state.
        /// </summary>
        private void deletionProcessor_RecordChapterDeletionAborted(object sender, DeletionProcessEventArgs e)
        {
            IRecordListDisplayer recordListDisplayer = this.GetService<IRecordListDisplayer>();
            Int32 recordId = e.RecordId;

            foreach (RecordListGridItemViewViewModel viewModel in processingViewModels)
            {
                if (viewModel.LibraryRecordModel.Id == recordId)
                {
                    LibraryRecordModel model = viewModel.LibraryRecordModel;
                    RecordListTypes viewModelStatus = viewModel.RecordListType;
                    Visibility recordListChapterGridViewViewModelVisibility = GetRecordListChapterGridViewViewModelVisibility(viewModelStatus, model);
                    viewModel.RecordListChapterGridViewViewModelVisibility = recordListChapterGridViewViewModelVisibility;
                    viewModel.RecordListChapterGridViewViewModel.RefreshViewSafe();
                }

            }
        }
    }
}
