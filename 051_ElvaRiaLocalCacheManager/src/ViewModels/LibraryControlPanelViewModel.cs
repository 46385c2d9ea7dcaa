/*
 * Bindable state for the library control panel: the select-all label, the root category node,
 * start and stop buttons, a content summary text and the Visibility flags that toggle these
 * controls. There is no constructor, so strings and button view models start null. Every
 * Visibility starts at its enum default, Visible, until callers set it. Each setter skips equal
 * values and otherwise raises PropertyChanged via ViewModelBase, which stays silent while
 * RaisingEvent is false, so the view picks up only actual changes.
 */
using System.Windows;

namespace ElvaRia.LocalCache.Manager.ViewModels
{
    public class LibraryControlPanelViewModel : ViewModelBase
    {
        #region Properties
        private string _selectAllText;
        public string SelectAllText
        {
            get { return _selectAllText; }
            
            set {
                if (_selectAllText != value)
                {
                    _selectAllText = value;
                    OnPropertyChanged("SelectAllText");
                }
            }
        }

        /// <summary>
        /// Points at a category node whose children are sorted by SortingTag and filtered by
        /// visibility in its own collection view. Equality here is by reference, so reassigning the
        /// same instance raises nothing.
        /// </summary>
        private LibraryCategoryNodeViewModel _rootCategoryNodeViewModel;
        public LibraryCategoryNodeViewModel RootCategoryNodeViewModel
        {
            get { return _rootCategoryNodeViewModel; }
            
            set {
                if (_rootCategoryNodeViewModel != value)
                {
                    _rootCategoryNodeViewModel = value;
                    OnPropertyChanged("RootCategoryNodeViewModel");
                }
            }
        }
      
        private ButtonViewModel _startCommandViewModel;
        public ButtonViewModel StartCommandViewModel
        {
            get { return _startCommandViewModel; }
            
            set {
                if (_startCommandViewModel != value)
                {
                    _startCommandViewModel = value;
                    OnPropertyChanged("StartCommandViewModel");
                }
            }
        }

        private Visibility _startCommandViewModelVisibility;
        public Visibility StartCommandViewModelVisibility
        {
            get { return _startCommandViewModelVisibility; }
            
            set {
                if (_startCommandViewModelVisibility != value)
                {
                    _startCommandViewModelVisibility = value;
                    OnPropertyChanged("StartCommandViewModelVisibility");
                }
            }
        }

        /// <summary>
        /// A single flag for the summary message and the stop controls together. It is kept apart
        /// from the per-button StartCommandViewModelVisibility and StopCommandViewModelVisibility.
        /// </summary>
        private Visibility _summaryMessageAndStopCommandVisibility;
        public Visibility SummaryMessageAndStopCommandVisibility
        {
            get { return _summaryMessageAndStopCommandVisibility; }
            
            set {
                if (_summaryMessageAndStopCommandVisibility != value)
                {
                    _summaryMessageAndStopCommandVisibility = value;
                    OnPropertyChanged("SummaryMessageAndStopCommandVisibility");
                }
            }
        }

        private ButtonViewModel _stopCommandViewModel;
        public ButtonViewModel StopCommandViewModel
        {
            get { return _stopCommandViewModel; }
            
            set {
                if (_stopCommandViewModel != value)
                {
                    _stopCommandViewModel = value;
                    OnPropertyChanged("StopCommandViewModel");
                }
            }
        }

        private Visibility _stopCommandViewModelVisibility;
        public Visibility StopCommandViewModelVisibility
        {
            get { return _stopCommandViewModelVisibility; }
            
            set {
                if (_stopCommandViewModelVisibility != value)
                {
                    _stopCommandViewModelVisibility = value;
                    OnPropertyChanged("StopCommandViewModelVisibility");
                }
            }
        }

        /// <summary>
        /// The setter compares strings by value, so assigning identical text, for example the same
        /// summary twice, raises no notification.
        /// </summary>
        private string _contentSummaryMessage;
        public string ContentSummaryMessage
        {
            get { return _contentSummaryMessage; }
            set {
                if (_contentSummaryMessage != value)
                {
                    _contentSummaryMessage = value;
                    OnPropertyChanged("ContentSummaryMessage");
                }
            }
        }
        #endregion Properties
    }
}
