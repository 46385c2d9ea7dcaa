/*
 * Builds the library content view model from a category and two commands, then keeps its control
 * panel and tree visibility in step with the root category node. CreateViewModel asks a
 * LibraryCategoryNodeViewModelController from the service container for the category node. It then
 * builds the control panel with Start and Stop buttons bound to the supplied commands and
 * subscribes to the node's PropertyChanged. The last created view model is held in a field that
 * GetViewModel, the panel updates and the change handlers all read, so CreateViewModel must run
 * before any of them. Node changes to IsVisible and IsCheckable, plus outside calls to
 * UpdateControlPanelView and UpdateControlPanelSummaryMessage, switch which panel parts show.
 */
namespace ElvaRia.LocalCache.Manager.ViewModelControllers
{
    #region Import
    using ElvaRia.LocalCache.Manager.Interfaces;
    using ElvaRia.LocalCache.Manager.Models;
    using ElvaRia.LocalCache.Manager.Resources;
    using ElvaRia.LocalCache.Manager.ViewModels;
    using ElvaRia.Upload.Components;
    using System;
    using System.Collections.Generic;
    using System.ComponentModel;
    using System.ComponentModel.Design;
    using System.Linq;
    using System.Windows;
    using System.Windows.Input;

    #endregion Import

    #region Definition

    /// <summary>
    /// LibraryContentViewModelController.
    /// </summary>
    public class LibraryContentViewModelController :
        IDisposable, IServiceProvider, IViewModelController
    {
        #region Fields

        /// <summary>
        /// Set once disposal has run, so later Dispose calls do nothing more.
        /// </summary>
        private bool disposed;
        /// <summary>
        /// Child container chained to the parent provider; when a service is not found here, the
        /// lookup goes on to the parent.
        /// </summary>
        private ServiceContainer services;
        /// <summary>
        /// Most recently created content view model; null until CreateViewModel runs, and replaced
        /// if it runs again.
        /// </summary>
        private LibraryContentViewModel _libraryContentViewModel;

        /// <summary>
        /// Category nodes already subscribed to. It keeps the PropertyChanged handler from being
        /// attached twice, and UpdateControlPanelView takes its first entry as the root node.
        /// </summary>
        private HashSet<LibraryCategoryNodeViewModel> _categoryNodeViewModels;

        #endregion Fields

        #region IDisposable Methods

        /// <summary>
        /// Dispose.
        /// </summary>
        public void Dispose()
        {
            Dispose(true);
            GC.SuppressFinalize(this);
        }
        /// <summary>
        /// Both Dispose and the finalizer reach this path; exceptions from the container are
        /// swallowed, so the disposed flag is set even when its disposal fails.
        /// </summary>
        protected virtual void Dispose(bool disposing)
        {
            if (!disposed)
            {
                try
                {
                    this.services.Dispose();
                }
                catch { }
                disposed = true;
            }
        }

        #endregion IDisposable Methods

        #region IServiceProvider Interface

        /// <summary>
        /// Get service object. 
        /// </summary>
        /// <param name="serviceType"></param>
        /// <returns></returns>
        object IServiceProvider.GetService(Type serviceType)
        {
            // Returns null rather than throwing, as IServiceProvider callers expect for an unknown
            // service.
            if (this.services != null)
            {
                return this.services.GetService(serviceType);
            }
            return null;
        }

        #endregion IServiceProvider Interface

        #region IViewModelController Interface

        /// <summary>
        /// Create LibraryContentViewModel
        /// </summary>
        /// <param name="parameter"></param>
        /// <returns></returns>
        ViewModelBase IViewModelController.CreateViewModel(object parameter)
        {
            // The cast throws InvalidCastException for any argument that is not a Parameter; a
            // null argument casts to null and then fails on para.Category.
            Parameter para = (Parameter)parameter;
            this._libraryContentViewModel = this.CreateViewModel(para);
            // Registration follows creation, so the new root node's IsVisible and IsCheckable
            // changes drive the panel from the start.
            this.Register(para, _libraryContentViewModel);
            return this._libraryContentViewModel;
        }

        /// <summary>
        /// Get LibraryContentViewModel.
        /// </summary>
        /// <param name="parameter"></param>
        /// <returns></returns>
        ViewModelBase IViewModelController.GetViewModel(object parameter)
        {
            Parameter para = (Parameter)parameter;
            // The parameter is cast but not used; the stored view model is returned, or null if
            // none has been created yet.
            return GetViewModel(para);
        }

        void IViewModelController.RemoveViewModel(object parameter)
        {
            // Callers cannot detach the view model through this interface.
            throw new NotSupportedException();
        }

        #endregion IViewModelController Interface

        #region Class Methods

        /// <summary>
        /// LibraryContentViewModelController's constructor.
        /// </summary>
        public LibraryContentViewModelController(IServiceProvider parentProvider)
        {
            this.services = new ServiceContainer(parentProvider);
            this._categoryNodeViewModels = new HashSet<LibraryCategoryNodeViewModel>();
        }

        /// <summary>
        /// LibraryContentViewModelController's destructor.
        /// </summary>
        ~LibraryContentViewModelController()
        {
            Dispose(false);
        }

        /// <summary>
        /// Create LibraryContentViewModel.
        /// </summary>
        /// <param name="para"></param>
        /// <returns></returns>
        private LibraryContentViewModel CreateViewModel(Parameter para)
        {
            LibraryCategoryNodeViewModelController categoryViewModelController =
                this.GetService<LibraryCategoryNodeViewModelController>();
            // The node controller turns the requested category into the tree's root node. The call
            // goes through IViewModelController and returns a ViewModelBase, hence the downcast.
            LibraryCategoryNodeViewModel categoryNodeViewModel = (LibraryCategoryNodeViewModel)((IViewModelController)categoryViewModelController).CreateViewModel(
                new LibraryCategoryNodeViewModelController.Parameter() { Category = para.Category });

            // The control panel asks the node controller again for a node for the same category;
            // it does not reuse the one above.
            LibraryControlPanelViewModel controlPanelViewModel = CreateControlPanelViewModel(para);

            // Shown in place of the tree when the root node reports IsVisible false.
            MessageViewModel emptyContentMessageViewModel = new MessageViewModel()
            {
                Message = TextStrings.EmptyContentText
            };

            // Tree and empty-message visibilities are left at the view model's defaults here. They
            // change only when the root node raises an IsVisible change.
            LibraryContentViewModel viewModel = new LibraryContentViewModel()
            {
                CategoryNodeViewModel = categoryNodeViewModel,
                LibraryContentEmptyMessageViewModel = emptyContentMessageViewModel,
                ControlPanelViewModel = controlPanelViewModel
            };

            return viewModel;
        }

        /// <summary>
        /// Get LibraryContentViewModel.
        /// </summary>
        /// <param name="para"></param>
        /// <returns></returns>
        private LibraryContentViewModel GetViewModel(Parameter para)
        {
            return this._libraryContentViewModel;
        }

        /// <summary>
        /// Register for PropertyChanged.
        /// </summary>
        /// <param name="para"></param>
        /// <param name="viewModel"></param>
        private void Register(Parameter para, LibraryContentViewModel viewModel)
        {
            // Only new nodes subscribe. A second CreateViewModel with a node already in the set
            // adds no handler, so each change is handled once.
            if (!this._categoryNodeViewModels.Contains(viewModel.CategoryNodeViewModel))
            {
                this._categoryNodeViewModels.Add(viewModel.CategoryNodeViewModel);
                viewModel.CategoryNodeViewModel.PropertyChanged += RootCategoryNodeViewModel_PropertyChanged;
            }
        }

        #region Panel trigger events

        /// <summary>
        /// Update control panel view (visibility and summary message).
        /// </summary>
        public void UpdateControlPanelView(bool startup, int downloadQueueSize)
        {
            // With one registered node this is the root. A HashSet keeps no insertion order, so
            // after several CreateViewModel calls the node picked here is not defined.
            LibraryCategoryNodeViewModel rootViewModel = this._categoryNodeViewModels.FirstOrDefault();
            // Startup decides from eligible videos and ignores downloadQueueSize; later calls
            // decide from the queue size.
            if (startup)
            {
                if (rootViewModel != null)
                {
                    // Counts the root's tree nodes whose IsCheckable is true; for example, three
                    // nodes with one checkable give 1, so Start is shown.
                    int syncOnlineVideoCount = rootViewModel.LibraryTreeNodeViewModels.Where(tnvm => tnvm.IsCheckable).Count();
                    if (syncOnlineVideoCount > 0)
                    {
                        // Stop stays Visible here even though the summary row is collapsed, which
                        // keeps UpdateControlPanelSummaryMessage able to write the message.
                        this._libraryContentViewModel.ControlPanelViewModel.StartCommandViewModelVisibility = Visibility.Visible;
                        this._libraryContentViewModel.ControlPanelViewModel.SummaryMessageAndStopCommandVisibility = Visibility.Collapsed;
                        this._libraryContentViewModel.ControlPanelViewModel.StopCommandViewModelVisibility = Visibility.Visible; // It is irrelevant. 
                    }
                    else
                    {
                        // Nothing eligible: show this fixed text with Stop set to Hidden, which
                        // also stops UpdateControlPanelSummaryMessage from overwriting it.
                        string summaryMessage = "No videos are eligible for local cache download.";
                        this._libraryContentViewModel.ControlPanelViewModel.StartCommandViewModelVisibility = Visibility.Collapsed;
                        this._libraryContentViewModel.ControlPanelViewModel.SummaryMessageAndStopCommandVisibility = Visibility.Visible;
                        this._libraryContentViewModel.ControlPanelViewModel.StopCommandViewModelVisibility = Visibility.Hidden; // It is irrelevant. 
                        this._libraryContentViewModel.ControlPanelViewModel.ContentSummaryMessage = summaryMessage;
                    }
                }
            }
            else
            {
                // A non-empty queue shows the summary row with Stop and hides Start. The message
                // is cleared so that later UpdateControlPanelSummaryMessage calls can fill it.
                if (downloadQueueSize > 0)
                {
                    this._libraryContentViewModel.ControlPanelViewModel.StartCommandViewModelVisibility = Visibility.Collapsed;
                    this._libraryContentViewModel.ControlPanelViewModel.SummaryMessageAndStopCommandVisibility = Visibility.Visible;
                    this._libraryContentViewModel.ControlPanelViewModel.StopCommandViewModelVisibility = Visibility.Visible;
                    this._libraryContentViewModel.ControlPanelViewModel.ContentSummaryMessage = string.Empty;
                }
                else
                {
                    // Queue empty: a root that is no longer checkable has nothing left to fetch,
                    // so the finished message replaces Start. Precondition: a root node must
                    // already be registered before a non-startup call with an empty queue.
                    if (rootViewModel.IsCheckable == false)
                    {
                        string summaryMessage = "All videos have their local cache downloaded.";
                        this._libraryContentViewModel.ControlPanelViewModel.StartCommandViewModelVisibility = Visibility.Collapsed;
                        this._libraryContentViewModel.ControlPanelViewModel.SummaryMessageAndStopCommandVisibility = Visibility.Visible;
                        this._libraryContentViewModel.ControlPanelViewModel.StopCommandViewModelVisibility = Visibility.Hidden;
                        this._libraryContentViewModel.ControlPanelViewModel.ContentSummaryMessage = summaryMessage;
                    }
                    else
                    {
                        // Some videos are still eligible, so the panel goes back to the Start
                        // state.
                        this._libraryContentViewModel.ControlPanelViewModel.StartCommandViewModelVisibility = Visibility.Visible;
                        this._libraryContentViewModel.ControlPanelViewModel.SummaryMessageAndStopCommandVisibility = Visibility.Collapsed;
                        this._libraryContentViewModel.ControlPanelViewModel.StopCommandViewModelVisibility = Visibility.Visible;  // It is irrelevant.
                    }
                }
            }
        }

        /// <summary>
        /// Update control panel summary message.
        /// </summary>
        public void UpdateControlPanelSummaryMessage(string message)
        {
            // Writes only while Stop is Visible. The finished and nothing-eligible states set Stop
            // to Hidden, so their fixed messages stay. For example, once the queue drains and the
            // root becomes uncheckable, later calls here change nothing.
            if (this._libraryContentViewModel.ControlPanelViewModel.StopCommandViewModelVisibility == Visibility.Visible)
            {
                this._libraryContentViewModel.ControlPanelViewModel.ContentSummaryMessage = message;
            }
        }

        #endregion Panel trigger events

        /// <summary>
        /// Create LibraryControlPanelViewModel.
        /// </summary>
        /// <param name="para"></param>
        /// <returns></returns>
        private LibraryControlPanelViewModel CreateControlPanelViewModel(Parameter para)
        {
            LibraryCategoryNodeViewModelController categoryViewModelController =
                this.GetService<LibraryCategoryNodeViewModelController>();
            // The same category is the CommandParameter of both buttons, so the download and
            // cancel commands both receive the root category.
            LibraryCategory cat = para.Category;
            LibraryCategoryNodeViewModel categoryNodeViewModel = (LibraryCategoryNodeViewModel)((IViewModelController)categoryViewModelController).CreateViewModel(
                new LibraryCategoryNodeViewModelController.Parameter() { Category = cat });

            // Starts in the Start state, with Start visible and the summary row collapsed, until
            // UpdateControlPanelView or the IsCheckable handler changes it.
            LibraryControlPanelViewModel controlPanelViewModel = new LibraryControlPanelViewModel()
            {
                RootCategoryNodeViewModel = categoryNodeViewModel,

                SelectAllText = "Select All",

                StartCommandViewModel = new ButtonViewModel()
                {
                    Command = para.DownloadCommand,
                    CommandParameter = cat,
                    Text = TextStrings.DownloadSelectedVideosCommandText
                },
                StartCommandViewModelVisibility = Visibility.Visible,

                SummaryMessageAndStopCommandVisibility = Visibility.Collapsed,

                StopCommandViewModel = new ButtonViewModel()
                {
                    Command = para.CancelCommand,
                    CommandParameter = cat,
                    Text = TextStrings.CancelAllDownloadCommandText
                },
                StopCommandViewModelVisibility = Visibility.Visible
            };

            return controlPanelViewModel;
        }


        /// <summary>
        /// RootCategoryNodeViewModel_IsVisibleChanged.
        /// </summary>
        /// <param name="cnViewModel"></param>
        private void RootCategoryNodeViewModelHandler_IsVisibleChanged(LibraryCategoryNodeViewModel cnViewModel)
        {
            // The tree and the empty-content message are exclusive: after each change exactly one
            // of them is visible.
            if (cnViewModel.IsVisible)
            {
                this._libraryContentViewModel.LibraryContentTreeViewVisibility = Visibility.Visible;
                this._libraryContentViewModel.LibraryContentEmptyMessageViewModelVisibility = Visibility.Collapsed;
            }
            else
            {
                this._libraryContentViewModel.LibraryContentTreeViewVisibility = Visibility.Collapsed;
                this._libraryContentViewModel.LibraryContentEmptyMessageViewModelVisibility = Visibility.Visible;
            }
        }

        /// <summary>
        /// CategoryNodeViewModel_IsCheckable.
        /// </summary>
        /// <param name="cnViewModel"></param>
        private void RootCategoryNodeViewModelHandler_IsCheckableChanged(LibraryCategoryNodeViewModel cnViewModel)
        {
            // Only a change to false acts here. Becoming checkable again leaves the panel as it is
            // until UpdateControlPanelView runs.
            if (cnViewModel.IsCheckable == false)
            {
                string summaryMessage = "All videos have their local cache downloaded.";
                this._libraryContentViewModel.ControlPanelViewModel.StartCommandViewModelVisibility = Visibility.Collapsed;
                this._libraryContentViewModel.ControlPanelViewModel.SummaryMessageAndStopCommandVisibility = Visibility.Visible;
                this._libraryContentViewModel.ControlPanelViewModel.StopCommandViewModelVisibility = Visibility.Hidden;
                this._libraryContentViewModel.ControlPanelViewModel.ContentSummaryMessage = summaryMessage;
            }
        }

        /// <summary>
        /// RootCategoryNodeViewModel_PropertyChanged.
        /// </summary>
        /// <param name="sender"></param>
        /// <param name="e"></param>
        private void RootCategoryNodeViewModel_PropertyChanged(object sender, PropertyChangedEventArgs e)
        {
            // The cast holds because this handler is private and attached only in Register, to a
            // LibraryCategoryNodeViewModel.
            LibraryCategoryNodeViewModel cnViewModel = (LibraryCategoryNodeViewModel)sender;
            // Property names are matched as plain strings and other names are ignored, so renaming
            // IsVisible or IsCheckable on the node would quietly stop these updates.
            switch (e.PropertyName)
            {
                case "IsVisible":
                    RootCategoryNodeViewModelHandler_IsVisibleChanged(cnViewModel);
                    break;
                case "IsCheckable":
                    RootCategoryNodeViewModelHandler_IsCheckableChanged(cnViewModel);
                    break;
            }
        }

        #endregion Class Methods

        /// <summary>
        /// Parameter.
        /// </summary>
        public class Parameter
        {
            /// <summary>
            /// Commands bound to the Start and Stop buttons; Category becomes the root node and the
            /// command parameter of both buttons.
            /// </summary>
            public ICommand DownloadCommand { get; set; }
            public ICommand CancelCommand { get; set; }
            public LibraryCategory Category { get; set; }
        }
    }

    #endregion Definition

}
