/*
 * Builds one record-list screen model per RecordListTypes value, caches it, and then keeps its
 * panels, messages and title in step with events from the removal process, the record organizer,
 * the list manager and the size querier. CreateViewModel builds each model from a tree-node model
 * and a grid model, both made by other controllers found through this controller's own service
 * container, plus a control panel and an empty-list message model it builds itself. The
 * constructor subscribes to the external events, and every handler writes into the cached models.
 * Three dictionaries keyed by list type hold the shared state. Handlers that index viewModels
 * directly expect a model for that type to have been created first, or they throw
 * KeyNotFoundException.
 */
using System;
using System.Collections.Generic;
using System.ComponentModel;
using System.ComponentModel.Design;
using System.Linq;
using System.Threading;
using System.Windows;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.Models;
using ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModels;
using ElvaRia.Upload.Forms.ViewModels;

namespace ElvaRia.Upload.Forms.BinaryContentDeletionAll.ViewModelControllers
{
    internal class RecordListViewViewModelController
        : IDisposable, IServiceProvider, IViewModelController
    {
        #region Protected Methods
        #region IDispose Impl

        /// <summary>
        /// Set once the container has been disposed, so later Dispose calls or the finalizer do
        /// nothing more.
        /// </summary>
        private bool disposed;

        public void Dispose()
        {
            Dispose(true);
            // Disposal has already happened, so the finalizer is told not to run Dispose(false) a
            // second time.
            GC.SuppressFinalize(this);
        }

        /// <summary>
        /// Reached both from Dispose() and from the finalizer. The container is disposed on either
        /// path, any exception it throws is discarded, and then the flag is set.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    services.Dispose();
                }
                catch
                {
                }

                disposed = true;
            }
        }

        #endregion

        #region IServiceProvider Impl

        /// <summary>
        /// Lookups go to the ServiceContainer, which falls back to the parent provider for service
        /// types not added to it directly.
        /// </summary>
        object IServiceProvider.GetService(Type serviceType)
        {
            if (services != null)
                return services.GetService(serviceType);
            return null;
        }

        #endregion

        #region IViewModelController Impl

        /// <summary>
        /// Get-or-create. The parameter must be a Parameter, or the cast throws
        /// InvalidCastException. Only RecordListType is used to find a cached model, so a later
        /// call for the same type with a different LibraryCategoryModel or different commands gets
        /// the first model back unchanged.
        /// </summary>
        ViewModelBase IViewModelController.CreateViewModel(object parameter)
        {
            var para = (Parameter)parameter;

            var vm = GetViewModel(para);
            if (vm == null)
            {
                vm = CreateViewModel(para);
                Register(para, vm);
            }

            return vm;
        }

        /// <summary>
        /// Only looks the model up and never creates one. It returns null when nothing is cached
        /// for the type.
        /// </summary>
        ViewModelBase IViewModelController.GetViewModel(object parameter)
        {
            var para = (Parameter)parameter;

            return GetViewModel(para);
        }

        void IViewModelController.RemoveViewModel(object parameter)
        {
        }

        #endregion
        #endregion

        #region Private Properties

        /// <summary>
        /// Created in the constructor with the parent provider as its parent, so services not
        /// registered here resolve from the parent.
        /// </summary>
        ServiceContainer services;

        /// <summary>
        /// Holds one screen model per list type. It is filled by Register, and every event handler
        /// below reads or loops over it.
        /// </summary>
        Dictionary<RecordListTypes, RecordListViewViewModel> viewModels { get; set; }
        /// <summary>
        /// Holds one control panel model per list type. CreateViewModel reuses an entry when one
        /// exists instead of building a new panel.
        /// </summary>
        Dictionary<RecordListTypes, RecordListControlViewViewModel> recordListControlViewViewModels { get; set; }
        /// <summary>
        /// Records which tree-node models already have the PropertyChanged handler, so a node is
        /// subscribed once per list type. All four list types are added up front, so the lookup in
        /// Register cannot miss for them.
        /// </summary>
        Dictionary<RecordListTypes, List<LibraryCategoryTreeNodeViewViewModel>> registeredLibraryCategoryTreeNodeViewViewModels { get; set; }
        
        #endregion

        #region Public Methods

        /// <summary>
        /// Subscribes to events from four services. The remover is resolved from parentProvider
        /// directly; the other three are resolved through this controller, whose container falls
        /// back to the parent.
        /// </summary>
        public RecordListViewViewModelController(IServiceProvider parentProvider)
        {
            services = new ServiceContainer(parentProvider);
            viewModels = new Dictionary<RecordListTypes, RecordListViewViewModel>();
            recordListControlViewViewModels = new Dictionary<RecordListTypes, RecordListControlViewViewModel>();
            registeredLibraryCategoryTreeNodeViewViewModels = new Dictionary<RecordListTypes, List<LibraryCategoryTreeNodeViewViewModel>>
            {
                {RecordListTypes.All, new List<LibraryCategoryTreeNodeViewViewModel>()},
                {RecordListTypes.Failed, new List<LibraryCategoryTreeNodeViewViewModel>()},
                {RecordListTypes.Pending, new List<LibraryCategoryTreeNodeViewViewModel>()},
                {RecordListTypes.Removed, new List<LibraryCategoryTreeNodeViewViewModel>()},
            };

            // Get ILibraryDataRemover instance
            var libraryDataRemover = parentProvider.GetService<ILibraryDataRemover>();
            // Process-level events switch every cached panel between progress and idle states. The
            // per-record events below only rewrite the progress text.
            libraryDataRemover.ProcessStarted += libraryDataRemover_ProcessStarted;
            libraryDataRemover.ProcessCompleted += libraryDataRemover_ProcessCompleted;
            libraryDataRemover.ProcessAborted += libraryDataRemover_ProcessAborted;
            libraryDataRemover.RecordProcessStarted += libraryDataRemover_RecordProcessStarted;
            libraryDataRemover.RecordProcessCompleted += libraryDataRemover_RecordProcessCompleted;
            libraryDataRemover.RecordProcessAborted += libraryDataRemover_RecordProcessAborted;

            // Get IRecordListOrganizer instance
            var recordListOrganizer = this.GetService<IRecordListOrganizer>();
            // Changing swaps which of the tree or grid is visible; Changed refreshes the grid.
            recordListOrganizer.RecordOrganizerTypeChanging += recordListOrganizer_RecordOrganizerTypeChanging;
            recordListOrganizer.RecordOrganizerTypeChanged += recordListOrganizer_RecordOrganizerTypeChanged;

            // Get IRecordListManager instance
            var recordListMgr = this.GetService<IRecordListManager>();
            // Selecting a list refreshes its grid if needed and starts an async size query, whose
            // result comes back through QueryCompleted.
            recordListMgr.RecordListSelected += recordListMgr_RecordListSelected;

            var recordListSizeQuerier = this.GetService<IRecordListSizeQuerier>();
            recordListSizeQuerier.QueryCompleted += recordListSizeQuerier_QueryCompleted;
        }

        /// <summary>
        /// Runs only if Dispose was never called, and goes through the same disposal path with
        /// disposing false.
        /// </summary>
        ~RecordListViewViewModelController()
        {
            Dispose(false);
        }

        #endregion

        #region Non Public Methods

        #region CreateResources

        /// <summary>
        /// Returns string.Empty for any value outside the four cases, whereas the two text helpers
        /// below return null.
        /// </summary>
        private string GetRecordListViewTitle(RecordListTypes recordListType)
        {
            var ret = string.Empty;

            switch (recordListType)
            {
                case RecordListTypes.All:
                    ret = Resources.TextStrings.RecordListViewTitleAll;
                    break;
                case RecordListTypes.Removed:
                    ret = Resources.TextStrings.RecordListViewTitleRemoved;
                    break;
                case RecordListTypes.Pending:
                    ret = Resources.TextStrings.RecordListViewTitlePending;
                    break;
                case RecordListTypes.Failed:
                    ret = Resources.TextStrings.RecordListViewTitleFailed;
                    break;
                default:
                    break;
            }

            return ret;
        }

        /// <summary>
        /// Gives the text shown by the empty-list message view for each list type.
        /// </summary>
        private string GetRecordListEmptyText(RecordListTypes recordListType)
        {
            string ret = null;

            switch (recordListType)
            {
                case RecordListTypes.All:
                    ret = Resources.TextStrings.RecordListEmptyAllText;
                    break;
                case RecordListTypes.Removed:
                    ret = Resources.TextStrings.RecordListEmptyRemovedText;
                    break;
                case RecordListTypes.Pending:
                    ret = Resources.TextStrings.RecordListEmptyPendingText;
                    break;
                case RecordListTypes.Failed:
                    ret = Resources.TextStrings.RecordListEmptyFailedText;
                    break;
                default:
                    break;
            }

            return ret;
        }

        /// <summary>
        /// Only the All list has a text. Removed, Pending, Failed and any other value give null.
        /// </summary>
        private string GetNoRecordAvailableSelectText(RecordListTypes recordListType)
        {
            string ret = null;

            switch (recordListType)
            {
                case RecordListTypes.All:
                    ret = Resources.TextStrings.NoRecordAvailableSelectAllText;
                    break;
                case RecordListTypes.Removed:
                    break;
                case RecordListTypes.Pending:
                    break;
                case RecordListTypes.Failed:
                    break;
                default:
                    break;
            }

            return ret;
        }

        /// <summary>
        /// Builds a new screen model and does not cache it; caching is done by Register. The title
        /// starts as the type's title followed by "(0)", so a title T shows "T(0)" until a size
        /// query for that type finishes and replaces the count.
        /// </summary>
        private RecordListViewViewModel CreateViewModel(Parameter para)
        {
            var recordListType = para.RecordListType;
            var libMod = para.LibraryCategoryModel;

            // RecordListViewTitle
            var recordListViewTitle = string.Format("{0}(0)", GetRecordListViewTitle(recordListType));

            // LibraryCategoryTreeNodeViewViewModel
            var libraryCategoryTreeNodeViewViewModel = (LibraryCategoryTreeNodeViewViewModel)(this.GetService<LibraryCategoryTreeNodeViewViewModelController>() as IViewModelController).CreateViewModel(new LibraryCategoryTreeNodeViewViewModelController.Parameter()
            {
                LibraryCategoryModel = libMod,
                RecordListType = recordListType,
            });

            // RecordListControlViewViewModel
            var recordListControlViewViewModel = GetRecordListControlViewViewModel(para);
            // A control panel already registered for this type is reused. That keeps
            // RegisterRecordListControlViewViewModel, which would throw on a duplicate key, from
            // running twice for the same type.
            if (recordListControlViewViewModel == null)
            {
                recordListControlViewViewModel = CreateRecordListControlViewViewModel(para);

                RegisterRecordListControlViewViewModel(para, recordListControlViewViewModel);
            }

            // RecordListEmptyViewViewModel
            var message = GetRecordListEmptyText(recordListType);
            // The empty view carries the text for this type and is shown when the tree node
            // reports that it is not visible.
            var recordListEmptyViewViewModel = new MessageViewViewModel()
            {
                Message = message,
            };

            // RecordListGridViewViewModel
            var recordListGridViewViewModel = (RecordListGridViewViewModel)(this.GetService<RecordListGridViewViewModelController>() as IViewModelController).CreateViewModel(new RecordListGridViewViewModelController.Parameter()
            {
                LibraryCategoryModel = libMod,
                RecordListType = recordListType,
            });

            // Visibility properties not set here keep whatever default the model has until the
            // event handlers change them.
            var ret = new RecordListViewViewModel()
            {
                LibraryCategoryTreeNodeViewViewModel = libraryCategoryTreeNodeViewViewModel,
                RecordListControlViewViewModel = recordListControlViewViewModel,
                RecordListEmptyViewViewModel = recordListEmptyViewViewModel,
                RecordListGridViewViewModel = recordListGridViewViewModel,
                RecordListType = recordListType,
                RecordListViewTitle = recordListViewTitle,
            };

            // Sets the panel's starting state. A null message means nothing is shown in the
            // message text yet.
            ShowNoRecordsAvailableMessageOrCommandPanel(ret, libraryCategoryTreeNodeViewViewModel, recordListType, null);

            return ret;
        }

        #endregion

        #region GetViewModel

        /// <summary>
        /// Returns null for a type that has not been registered yet.
        /// </summary>
        private RecordListViewViewModel GetViewModel(Parameter para)
        {
            if (viewModels.ContainsKey(para.RecordListType))

                return viewModels[para.RecordListType];
            return null;
        }

        #endregion

        #region Register

        /// <summary>
        /// Caches the model. Dictionary.Add throws ArgumentException on a second registration for
        /// the same type, which CreateViewModel avoids by calling this only after GetViewModel
        /// returned null.
        /// </summary>
        private void Register(Parameter para, RecordListViewViewModel viewModel)
        {
            viewModels.Add(para.RecordListType, viewModel);

            /* Register PropertyChanged event handler 
             * for LibraryCategoryTreeNodeViewViewModel.
             */
            var libraryCategoryTreeNodeViewViewModel = viewModel.LibraryCategoryTreeNodeViewViewModel;
            var registeredLibraryCategoryTreeNodeViewViewModelList = registeredLibraryCategoryTreeNodeViewViewModels[para.RecordListType];
            // The Contains check stops the same node instance from getting a second subscription.
            // A second subscription would make each IsVisible or IsCheckable change run the update
            // twice.
            if (!registeredLibraryCategoryTreeNodeViewViewModelList.Contains(libraryCategoryTreeNodeViewViewModel))
            {
                registeredLibraryCategoryTreeNodeViewViewModelList.Add(libraryCategoryTreeNodeViewViewModel);

                // From here on, changes to the node's IsVisible and IsCheckable drive the content
                // and panel visibility of this type's model.
                libraryCategoryTreeNodeViewViewModel.PropertyChanged += libraryCategoryTreeNodeViewViewModel_PropertyChanged;
            }
        }

        #endregion

        #region ILibraryDataRemover Events

        #region ProcessStarted

        /// <summary>
        /// Applies to every cached list, including Removed. Each command panel is hidden and the
        /// message view shows the start text, which the per-record events then overwrite with
        /// progress.
        /// </summary>
        private void libraryDataRemover_ProcessStarted(object sender, LibraryDataRemoverEventArgs e)
        {
            string message = Resources.TextStrings.RemovalProcessStartText;

            foreach (var pair in viewModels)
            {
                var recordListType = pair.Key;
                var viewModel = pair.Value;

                // Make control panel invisible, and change message
                viewModel.RecordListControlViewViewModel.RecordListControlCommandViewVisibility = Visibility.Collapsed;
                viewModel.RecordListControlViewViewModel.RecordListControlMessageViewVisibility = Visibility.Visible;
                viewModel.RecordListControlViewViewModel.RecordListControlMessageViewViewModel.RecordListMessage = message;
            }
        }

        #endregion

        #region ProcessCompleted

        /// <summary>
        /// Hands each list back to ShowNoRecordsAvailableMessageOrCommandPanel with the completion
        /// text. For the All list with no checkable records, that method replaces the text with its
        /// own no-records text.
        /// </summary>
        private void libraryDataRemover_ProcessCompleted(object sender, LibraryDataRemoverEventArgs e)
        {
            var message = Resources.TextStrings.RemovalProcessCompleteText;

            foreach (var pair in viewModels)
            {
                var recordListType = pair.Key;
                var viewModel = pair.Value;
                var libraryCategoryTreeNodeViewViewModel = viewModel.LibraryCategoryTreeNodeViewViewModel;

                ShowNoRecordsAvailableMessageOrCommandPanel(viewModel, libraryCategoryTreeNodeViewViewModel, recordListType, message);
            }
        }
        #endregion

        #region ProcessAborted

        private void libraryDataRemover_ProcessAborted(object sender, LibraryDataRemoverEventArgs e)
        {
            // Format placeholder 0 gets an empty string and placeholder 1 gets the exception
            // message, or an empty string when the event carries no exception.
            var message = string.Format(Resources.TextStrings.RemovalProcessAbortedText, string.Empty, e.Exception == null ? string.Empty : e.Exception.Message);

            foreach (var pair in viewModels)
            {
                var recordListType = pair.Key;
                var viewModel = pair.Value;
                var libraryCategoryTreeNodeViewViewModel = viewModel.LibraryCategoryTreeNodeViewViewModel;

                ShowNoRecordsAvailableMessageOrCommandPanel(viewModel, libraryCategoryTreeNodeViewViewModel, recordListType, message);
            }
        }
        #endregion

        #region RecordProcessStarted

        /// <summary>
        /// Starting, completing and aborting a record all produce the same progress text computed
        /// from the event's current totals.
        /// </summary>
        private void libraryDataRemover_RecordProcessStarted(object sender, LibraryDataRemoverEventArgs e)
        {
            UpdateProgressDisplay(e);
        }

        #endregion

        #region RecordProcessCompleted

        private void libraryDataRemover_RecordProcessCompleted(object sender, LibraryDataRemoverEventArgs e)
        {
            UpdateProgressDisplay(e);
        }

        #endregion

        #region RecordProcessAborted

        private void libraryDataRemover_RecordProcessAborted(object sender, LibraryDataRemoverEventArgs e)
        {
            UpdateProgressDisplay(e);
        }

        #endregion
        #endregion

        /// <summary>
        /// Builds the progress text from the event alone and writes it to every cached list. For
        /// example, if 10 records are selected and 3 have succeeded so far, the text reports 3 of
        /// 10. The size is the sum of GetRemovedDataSize over the successful records, converted to
        /// a display unit.
        /// </summary>
        private void UpdateProgressDisplay(LibraryDataRemoverEventArgs e)
        {
            var totalNumber = e.Parameter.SelectedLibraryRecordModels.Count();
            var currentNumber = 0;
            // Only successful records are counted, so records that were aborted do not move the
            // current number forward.
            currentNumber += e.SuccessfulLibraryRecordModels.Count();
            var totalSize = e.SuccessfulLibraryRecordModels.Sum(slrm => slrm.GetRemovedDataSize());
            double size = 0.0;
            string sizeUnit = null;
            TextUtil.ConvertSizeToUnit(totalSize, out size, out sizeUnit);
            var format = string.Empty;
            // A converted size of zero or less picks the initial text, so the size figure appears
            // only once some data has actually been removed.
            if (size <= 0.0)
            {
                format = Resources.TextStrings.RemovalProcessProgressingInitialText;
            }
            else
            {
                format = Resources.TextStrings.RemovalProcessProgressingText;
            }

            // Placeholders: 0 is an empty string, 1 is the current count, 2 is the total, 3 is the
            // size rounded to a whole number, 4 is the unit. Math.Round without a mode rounds
            // halves to even, so 2.5 shows as 2.
            var message = string.Format(
                format,
                string.Empty,
                currentNumber,
                totalNumber,
                Math.Round(size, 0),
                sizeUnit
            );

            // Change message
            foreach (var pair in viewModels)
            {
                var recordListType = pair.Key;
                var viewModel = pair.Value;
                viewModel.RecordListControlViewViewModel.RecordListControlMessageViewViewModel.RecordListMessage = message;
            }
        }

        #region IRecordListOrganizer Events

        /// <summary>
        /// Throws KeyNotFoundException if the type has no cached model. Tree shows the tree and
        /// hides the grid, and DataGrid does the reverse. Any other value leaves both unchanged and
        /// does not touch e.Changed. The flag is only ever set to true, so a true set elsewhere is
        /// never cleared here.
        /// </summary>
        private void recordListOrganizer_RecordOrganizerTypeChanging(object sender, RecordListOrganizerEventArgs e)
        {
            var recordListType = e.RecordListType;
            var recordOrganizeType = e.RecordOrganizeType;

            var changed = false;
            var recordListViewViewModel = viewModels[recordListType];
            switch (recordOrganizeType)
            {
                case RecordOrganizeTypes.Tree:

                    recordListViewViewModel.LibraryCategoryTreeNodeViewViewModelVisibility = Visibility.Visible;

                    recordListViewViewModel.RecordListGridViewViewModelVisibility = Visibility.Collapsed;

                    changed = true;
                    break;
                case RecordOrganizeTypes.DataGrid:

                    recordListViewViewModel.LibraryCategoryTreeNodeViewViewModelVisibility = Visibility.Collapsed;

                    recordListViewViewModel.RecordListGridViewViewModelVisibility = Visibility.Visible;

                    changed = true;
                    break;
                default:
                    break;
            }

            if (changed)
            {
                e.Changed = true;
            }
        }

        /// <summary>
        /// Only the DataGrid layout needs work after the switch: its grid is refreshed. A switch to
        /// Tree or None does nothing here.
        /// </summary>
        private void recordListOrganizer_RecordOrganizerTypeChanged(object sender, RecordListOrganizerEventArgs e)
        {
            var recordListType = e.RecordListType;
            var recordOrganizeType = e.RecordOrganizeType;

            var recordListViewViewModel = viewModels[recordListType];

            switch (recordOrganizeType)
            {
                case RecordOrganizeTypes.None:
                    break;
                case RecordOrganizeTypes.Tree:
                    break;
                case RecordOrganizeTypes.DataGrid:
                    {
                        var recordListGridViewViewModel = recordListViewViewModel.RecordListGridViewViewModel;
                        recordListGridViewViewModel.RefreshViewSafe();
                    }
                    break;
                default:
                    break;
            }
        }

        #endregion

        #region IRecordListManager Events

        /// <summary>
        /// Asks the organizer for the layout of the selected list. The grid is refreshed only when
        /// that layout is DataGrid.
        /// </summary>
        private void recordListMgr_RecordListSelected(object sender, RecordListManagerEventArgs e)
        {
            var recordListOrganizer = this.GetService<IRecordListOrganizer>();

            // RecordListType
            var recordListType = e.RecordListType;
            var recordListViewViewModel = viewModels[recordListType];

            // RecordOrganizeType
            var recordOrganizeType = recordListOrganizer.GetOrganizeType(new RecordListOrganizerParameter()
            {
                RecordListType = recordListType,
            });
            switch (recordOrganizeType)
            {
                case RecordOrganizeTypes.None:
                    break;
                case RecordOrganizeTypes.Tree:
                    // Do nothing currently
                    break;
                case RecordOrganizeTypes.DataGrid:
                    {
                        var recordListGridViewViewModel = recordListViewViewModel.RecordListGridViewViewModel;
                        recordListGridViewViewModel.RefreshViewSafe();
                    }
                    break;
                default:
                    break;
            }

            // Runs for every selection whatever the layout. The count and size come back later in
            // recordListSizeQuerier_QueryCompleted.
            var service = this.GetService<IRecordListSizeQuerier>();
            service.QuerySizeAsync(new RecordListSizeQuerierParameter()
            {
                RecordListType = recordListType,
            });
        }
        
        #endregion

        #region IRecordListSizeQuerier Events

        /// <summary>
        /// Throws KeyNotFoundException when the queried type has no cached model. Only the Removed
        /// list gets a summary message; every list gets its title count updated.
        /// </summary>
        private void recordListSizeQuerier_QueryCompleted(object sender, RecordListSizeQuerierEventArgs e)
        {
            var para = e.Parameter;
            var result = e.Result;

            var recordListType = para.RecordListType;
            var viewModels_ = viewModels;
            var viewModel = viewModels_[recordListType];
            var totalNumber = result.TotalNumber;
            var totalApproximateSizeInUnit = result.TotalApproximateSizeInUnit;
            var totalApproximateUnitName = result.TotalApproximateUnitName;

            // Set properties of view model for 'Removed' record list control message
            if (recordListType == RecordListTypes.Removed)
            {
                // Compose summary message
                string message = null;
                // A count of zero or less uses the empty text. Exactly 1 uses the singular text,
                // which takes size and unit only. Anything larger uses the plural text, so 5
                // records give the count 5 followed by the size and unit.
                if (totalNumber <= 0)
                {
                    message = Resources.TextStrings.RecordListEmptyRemovedText;
                }
                else if (totalNumber == 1)
                {
                    message = string.Format(Resources.TextStrings.TotalRecordSizeRemovedText, totalApproximateSizeInUnit, totalApproximateUnitName);
                }
                else
                {
                    message = string.Format(Resources.TextStrings.TotalRecordSizePluralRemovedText, totalNumber, totalApproximateSizeInUnit, totalApproximateUnitName);
                }

                // Set to view which contains summary message
                viewModel.RecordListControlViewViewModel.RecordListControlCommandViewVisibility = Visibility.Collapsed;
                viewModel.RecordListControlViewViewModel.RecordListControlMessageViewVisibility = Visibility.Visible;
                viewModel.RecordListControlViewViewModel.RecordListControlMessageViewViewModel.StopCommandViewViewModelVisibility = Visibility.Hidden;
                viewModel.RecordListControlViewViewModel.RecordListControlMessageViewViewModel.RecordListMessage = message;
            }

            // Set RecordListViewTitle 
            var title = GetRecordListViewTitle(recordListType);
            // The title is set from a thread-pool work item that passes the assignment to
            // DispatchWpf, so this handler returns before the title changes. With title T and 5
            // records, the result is "T(5)".
            ThreadPool.QueueUserWorkItem((_) =>
            {
                UiInvokeExtensioncs.DispatchWpf(new Action(() =>
                {
                    viewModel.RecordListViewTitle = string.Format("{0}({1})", title, totalNumber);
                }));
            });
        }

        #endregion

        #region Create RecordListControlViewViewModel

        /// <summary>
        /// Builds the control panel with two parts: a command view holding the start button, the
        /// select-all text and the layout options, and a message view holding the status text and
        /// the stop button. Both buttons receive the LibraryCategoryModel as their command
        /// parameter.
        /// </summary>
        private RecordListControlViewViewModel CreateRecordListControlViewViewModel(Parameter para)
        {
            // Library category tree node view view model
            var libraryCategoryTreeNodeViewViewModelController = this.GetService<LibraryCategoryTreeNodeViewViewModelController>();
            
            var startButtonText = Resources.TextStrings.DeleteSelectedVideosCommandText;
            var defaultMessage = Resources.TextStrings.RecordListControlMessageDefault;
            var stopButtonText = Resources.TextStrings.CancelRemovalProcessCommandText;
            var selectAllText = Resources.TextStrings.SelectAllText;

            var startCommand = para.RemoveSelectedCommand;
            var stopCommand = para.CancelRemovalProcessCommand;
            var libMod = para.LibraryCategoryModel;
            var recordListType = para.RecordListType;

            // LibraryCategoryTreeNodeViewViewModel
            var rootLibraryCategoryTreeNodeViewViewModel = (LibraryCategoryTreeNodeViewViewModel)((libraryCategoryTreeNodeViewViewModelController as IViewModelController).CreateViewModel(new LibraryCategoryTreeNodeViewViewModelController.Parameter()
            {
                LibraryCategoryModel = libMod,
                RecordListType = recordListType,
            }));

            // Set visibility according to record list type
            Visibility recordListControlCommandViewVisibility = Visibility.Visible;
            // The Removed list starts without a command panel. The other lists start with it shown
            // and the message view collapsed.
            if (recordListType == RecordListTypes.Removed) recordListControlCommandViewVisibility = Visibility.Collapsed;
            Visibility recordListControlMessageViewVisibility = Visibility.Collapsed;

            // RecordListOrganizeTypeOptionsViewViewModel
            var recordListOrganizeTypeOptionsViewViewModel = new RecordListOrganizeTypeOptionsViewViewModel()
            {
                RecordListType = recordListType,
            };
            // The options are added in a fixed order, Tree first and DataGrid second, which the
            // index 0 selection below relies on.
            recordListOrganizeTypeOptionsViewViewModel.RecordListOrganizeTypeOptionViewViewModels.Add(new RecordListOrganizeTypeOptionViewViewModel()
            {
                Title = Resources.TextStrings.RecordOrganizeTypeTreeText,
                RecordOrganizeType = RecordOrganizeTypes.Tree
            });
            recordListOrganizeTypeOptionsViewViewModel.RecordListOrganizeTypeOptionViewViewModels.Add(new RecordListOrganizeTypeOptionViewViewModel()
            {
                Title = Resources.TextStrings.RecordOrganizeTypeDataGridText,
                RecordOrganizeType = RecordOrganizeTypes.DataGrid
            });
            // Tree is selected here, before RegisterRecordListControlViewViewModel attaches the
            // PropertyChanged handler, so this first selection does not call the organizer's
            // SetOrganizeType.
            recordListOrganizeTypeOptionsViewViewModel.SelectedRecordListOrganizeTypeOptionViewViewModel = recordListOrganizeTypeOptionsViewViewModel.RecordListOrganizeTypeOptionViewViewModels[0];

            // Start RecordListControlCommandViewViewModel
            var recordListControlCommandViewViewModel = new RecordListControlCommandViewViewModel()
            {
                RecordListOrganizeTypeOptionsViewViewModel = recordListOrganizeTypeOptionsViewViewModel,
                RootLibraryCategoryTreeNodeViewViewModel = rootLibraryCategoryTreeNodeViewViewModel,
                SelectAllText = selectAllText,
                StartCommandViewViewModel = new ButtonViewModel()
                {
                    Command = startCommand,
                    CommandParameter = libMod,
                    Text = startButtonText,
                }
            };

            // Start RecordListControlMessageViewViewModel
            var recordListControlMessageViewViewModel = new RecordListControlMessageViewViewModel() 
            {
                RecordListMessage = defaultMessage,
                StopCommandViewViewModel = new ButtonViewModel()
                {
                    Command = stopCommand,
                    CommandParameter = libMod,
                    Text = stopButtonText,
                }
            };

            // RecordListControlViewViewModel
            return new RecordListControlViewViewModel()
            {
                RecordListControlCommandViewViewModel = recordListControlCommandViewViewModel,
                RecordListControlCommandViewVisibility = recordListControlCommandViewVisibility,
                RecordListControlMessageViewViewModel = recordListControlMessageViewViewModel,
                RecordListControlMessageViewVisibility = recordListControlMessageViewVisibility,
            };
        }

        #endregion

        #region Get RecordListControlViewViewModel

        /// <summary>
        /// Returns null for a type that has no panel yet.
        /// </summary>
        private RecordListControlViewViewModel GetRecordListControlViewViewModel(Parameter para)
        {
            var recordListControlViewViewModels_ = recordListControlViewViewModels;
            if (recordListControlViewViewModels_.ContainsKey(para.RecordListType))
                return recordListControlViewViewModels_[para.RecordListType];
            return null;
        }

        #endregion

        #region Register RecordListControlViewViewModel

        /// <summary>
        /// Throws ArgumentException if a panel is already registered for the type. CreateViewModel
        /// calls this only after the lookup returned null.
        /// </summary>
        private void RegisterRecordListControlViewViewModel(Parameter para, RecordListControlViewViewModel recordListControlViewViewModel)
        {
            recordListControlViewViewModels.Add(para.RecordListType, recordListControlViewViewModel);

            // After this line, each change of the selected layout option is passed on to the
            // organizer.
            recordListControlViewViewModel.RecordListControlCommandViewViewModel.RecordListOrganizeTypeOptionsViewViewModel.PropertyChanged += RecordListOrganizeTypeOptionsViewViewModel_PropertyChanged;
        }

        #endregion

        #region libraryCategoryTreeNodeViewViewModel

        /// <summary>
        /// Decides which part of the control panel is shown. Removed hides both the command and
        /// message views. All shows the command panel when the tree node has checkable records, and
        /// otherwise shows the no-records text. Pending and Failed always show the command panel.
        /// The message argument is stored as the panel text, except in the no-records branch.
        /// </summary>
        private void ShowNoRecordsAvailableMessageOrCommandPanel(RecordListViewViewModel viewModel, LibraryCategoryTreeNodeViewViewModel libraryCategoryTreeNodeViewViewModel, RecordListTypes recordListType, string message)
        {
            if (recordListType == RecordListTypes.Removed)
            {
                viewModel.RecordListControlViewViewModel.RecordListControlCommandViewVisibility = Visibility.Collapsed;
                viewModel.RecordListControlViewViewModel.RecordListControlMessageViewVisibility = Visibility.Collapsed;
                viewModel.RecordListControlViewViewModel.RecordListControlMessageViewViewModel.RecordListMessage = message;
            }
            else if (recordListType == RecordListTypes.All)
            {
                // Whether records are available depends on the node's IsCheckable, so this branch
                // runs again whenever that property changes.
                if (AreThrereRecordsAvailableForSelection(libraryCategoryTreeNodeViewViewModel))
                {
                    viewModel.RecordListControlViewViewModel.RecordListControlCommandViewVisibility = Visibility.Visible;
                    viewModel.RecordListControlViewViewModel.RecordListControlMessageViewVisibility = Visibility.Collapsed;
                    viewModel.RecordListControlViewViewModel.RecordListControlMessageViewViewModel.StopCommandViewViewModelVisibility = Visibility.Visible;
                    viewModel.RecordListControlViewViewModel.RecordListControlMessageViewViewModel.RecordListMessage = message;
                }
                else
                {
                    // The caller's message is discarded here and replaced by the All list's
                    // no-records text. The stop button is hidden while keeping its layout space.
                    message = GetNoRecordAvailableSelectText(recordListType);
                    viewModel.RecordListControlViewViewModel.RecordListControlCommandViewVisibility = Visibility.Collapsed;
                    viewModel.RecordListControlViewViewModel.RecordListControlMessageViewVisibility = Visibility.Visible;
                    viewModel.RecordListControlViewViewModel.RecordListControlMessageViewViewModel.StopCommandViewViewModelVisibility = Visibility.Hidden;
                    viewModel.RecordListControlViewViewModel.RecordListControlMessageViewViewModel.RecordListMessage = message;
                }
            }
            else
            {
                viewModel.RecordListControlViewViewModel.RecordListControlCommandViewVisibility = Visibility.Visible;
                viewModel.RecordListControlViewViewModel.RecordListControlMessageViewVisibility = Visibility.Collapsed;
                viewModel.RecordListControlViewViewModel.RecordListControlMessageViewViewModel.RecordListMessage = message;
            }
        }

        /// <summary>
        /// True exactly when the given tree node is checkable.
        /// </summary>
        private bool AreThrereRecordsAvailableForSelection(LibraryCategoryTreeNodeViewViewModel libraryCategoryTreeNodeViewViewModel)
        {
            if (libraryCategoryTreeNodeViewViewModel.IsCheckable) return true;
            return false;
        }

        /// <summary>
        /// Throws KeyNotFoundException if the node's list type has no cached model. A visible node
        /// shows the content and hides the empty message; a hidden node does the reverse.
        /// </summary>
        private void UpdateAfterLibraryCategoryTreeNodeViewViewModelIsVisible(LibraryCategoryTreeNodeViewViewModel libraryCategoryTreeNodeViewViewModel)
        {
            var recordListType = libraryCategoryTreeNodeViewViewModel.RecordListType;
            var recordListViewViewModel = viewModels[recordListType];

            if (libraryCategoryTreeNodeViewViewModel.IsVisible)
            {
                recordListViewViewModel.RecordListContentViewVisibility = Visibility.Visible;
                recordListViewViewModel.RecordListEmptyViewViewModelVisibility = Visibility.Collapsed;
            }
            else
            {
                recordListViewViewModel.RecordListContentViewVisibility = Visibility.Collapsed;
                recordListViewViewModel.RecordListEmptyViewViewModelVisibility = Visibility.Visible;
            }
        }

        /// <summary>
        /// Re-runs the panel decision with a null message, so any earlier text on the panel is
        /// cleared unless the no-records text replaces it.
        /// </summary>
        private void UpdateAfterLibraryCategoryTreeNodeViewViewModelIsCheckable(LibraryCategoryTreeNodeViewViewModel libraryCategoryTreeNodeViewViewModel)
        {
            var recordListType = libraryCategoryTreeNodeViewViewModel.RecordListType;
            var viewModel = viewModels[recordListType];
            string message = null;
            ShowNoRecordsAvailableMessageOrCommandPanel(viewModel, libraryCategoryTreeNodeViewViewModel, recordListType, message);
        }

        /// <summary>
        /// The property names are matched as plain strings, so a property rename on the tree-node
        /// model would stop these updates without any error.
        /// </summary>
        private void libraryCategoryTreeNodeViewViewModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            var libraryCategoryTreeNodeViewViewModel = (LibraryCategoryTreeNodeViewViewModel)sender;

            switch (e.PropertyName)
            {
                case "IsVisible":
                    UpdateAfterLibraryCategoryTreeNodeViewViewModelIsVisible(libraryCategoryTreeNodeViewViewModel);
                    break;
                case "IsCheckable":
                    UpdateAfterLibraryCategoryTreeNodeViewViewModelIsCheckable(libraryCategoryTreeNodeViewViewModel);
                    break;
                default:
                    break;
            }
        }
        #endregion

        #region RecordListOrganizeTypeOptionsViewViewModel

        /// <summary>
        /// Expects a selected option to be present. It passes the selected layout and the options'
        /// list type to the organizer as the new organize type for that list.
        /// </summary>
        private void UpdateAfterRecordListOrganizeTypeOptionsViewViewModelSelectedRecordListOrganizeTypeOptionViewViewModel(RecordListOrganizeTypeOptionsViewViewModel recordListOrganizeTypeOptionsViewViewModel)
        {
            var recordListOrganizeTypeOptionViewViewModel = recordListOrganizeTypeOptionsViewViewModel.SelectedRecordListOrganizeTypeOptionViewViewModel;
            var recordListType = recordListOrganizeTypeOptionsViewViewModel.RecordListType;
            var recordOrganizeType = recordListOrganizeTypeOptionViewViewModel.RecordOrganizeType;

            var recordListOrganizer = this.GetService<IRecordListOrganizer>();
            recordListOrganizer.SetOrganizeType(new RecordListOrganizerParameter
            {
                RecordListType = recordListType,
                RecordOrganizeType = recordOrganizeType,
            });
        }

        /// <summary>
        /// Reacts only to a change of the selected option. Other property changes are ignored.
        /// </summary>
        private void RecordListOrganizeTypeOptionsViewViewModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            var recordListOrganizeTypeOptionsViewViewModel = (RecordListOrganizeTypeOptionsViewViewModel)sender;

            switch (e.PropertyName)
            {
                case "SelectedRecordListOrganizeTypeOptionViewViewModel":
                    {
                        UpdateAfterRecordListOrganizeTypeOptionsViewViewModelSelectedRecordListOrganizeTypeOptionViewViewModel(recordListOrganizeTypeOptionsViewViewModel);
                    }
                    break;
                default:
                    break;
            }
        }
        #endregion

        #endregion

        /// <summary>
        /// Only RecordListType serves as the cache key. The commands and LibraryCategoryModel are
        /// used only when a type's model is first built.
        /// </summary>
        public class Parameter
        {
            public Guid ServiceGuid { get; set; }
            public RecordListTypes RecordListType { get; set; }
            public System.Windows.Input.ICommand RemoveSelectedCommand { get; set; }
            public System.Windows.Input.ICommand CancelRemovalProcessCommand { get; set; }
            public LibraryCategoryModel LibraryCategoryModel { get; set; }
        }
    }
}
