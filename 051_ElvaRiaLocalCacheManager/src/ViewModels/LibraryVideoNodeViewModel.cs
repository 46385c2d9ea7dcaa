/*
 * View model for a video leaf in the library tree, adding download status on top of the base node.
 * That status is message and error text, a progress value, a JobState, and visibility flags for
 * the progress bar and the retry, download and cancel icons. StartDownload and CancelDownload turn
 * a user action into a call on ParentController with the video's Id, so ParentController and a
 * LibraryVideo in LibraryTreeNodeBaseData must be set first. GetSortingTag builds the key the
 * parent category sorts on, using the video prefix where category nodes use the category prefix.
 */
using ElvaRia.LocalCache.Manager.Controllers;
using ElvaRia.LocalCache.Manager.Models;
using ElvaRia.LocalCache.Manager.ViewModelControllers;
using System.Windows;

namespace ElvaRia.LocalCache.Manager.ViewModels
{
    public class LibraryVideoNodeViewModel : LibraryTreeNodeViewModel
    {

        #region Properties
        private string _message;
        public string Message
        {
            get { return _message; }
            set {
                if (_message != value)
                {
                    _message = value;
                    OnPropertyChanged("Message");
                }
            }
        }

        private string _errorMessage;
        public string ErrorMessage
        {
            get { return _errorMessage; }
            set {
                if (_errorMessage != value)
                {
                    _errorMessage = value;
                    OnPropertyChanged("ErrorMessage");
                }
            }
        }

        /// <summary>
        /// Compared with exact double equality, so any different value, however small the step,
        /// raises a change.
        /// </summary>
        private double _progress;
        public double Progress
        {
            get { return _progress; }
            set {
                if (_progress != value)
                {
                    _progress = value;
                    OnPropertyChanged("Progress");
                }
            }
        }

        private Visibility _progressVisibility;
        public Visibility ProgressVisibility
        {
            get { return _progressVisibility; }
            set {
                if (_progressVisibility != value)
                {
                    _progressVisibility = value;
                    OnPropertyChanged("ProgressVisibility");
                }
            }
        }

        private Visibility _retryVisibility;
        public Visibility RetryVisibility
        {
            get { return _retryVisibility; }
            set {
                if (_retryVisibility != value)
                {
                    _retryVisibility = value;
                    OnPropertyChanged("RetryVisibility");
                }
            }
        }

        private Visibility _downloadIconVisibility;
        public Visibility DownloadIconVisibility
        {
            get { return _downloadIconVisibility; }
            set {
                if (_downloadIconVisibility != value)
                {
                    _downloadIconVisibility = value;
                    OnPropertyChanged("DownloadIconVisibility");
                }
            }
        }

        private Visibility _cancelIconVisibility;
        public Visibility CancelIconVisibility
        {
            get { return _cancelIconVisibility; }
            set {
                if (_cancelIconVisibility != value)
                {
                    _cancelIconVisibility = value;
                    OnPropertyChanged("CancelIconVisibility");
                }
            }
        }

        private JobState _currentState;
        public JobState CurrentState
        {
            get { return _currentState; }
            set {
                if (_currentState != value)
                {
                    _currentState = value;
                    OnPropertyChanged("CurrentState");
                }
            }
        }

        /// <summary>
        /// This setter raises no PropertyChanged. The node only calls into this controller, from
        /// StartDownload and CancelDownload.
        /// </summary>
        private LibraryVideoNodeViewModelController _parentController;
        public LibraryVideoNodeViewModelController ParentController
        {
            get { return _parentController; }
            set {
                if (_parentController != value)
                {
                    _parentController = value;
                }
            }
        }
        #endregion Properties

        #region Constructors
        /// <summary>
        /// Starts with only the progress area visible; the retry, download and cancel icons stay
        /// collapsed until set otherwise.
        /// </summary>
        public LibraryVideoNodeViewModel() : base()
        {
            _progressVisibility = Visibility.Visible;
            _retryVisibility = Visibility.Collapsed;
            _downloadIconVisibility = Visibility.Collapsed;
            _cancelIconVisibility = Visibility.Collapsed;
        }
        #endregion Constructors

        #region LibraryTreeNodeViewModel
        /// <summary>
        /// For example, Title "  Intro " with Id 12 yields the video prefix followed by "Intro_12".
        /// A null Title gives an empty title part and null base data gives Id 0, so such nodes
        /// still get a tag.
        /// </summary>
        public override string GetSortingTag()
        {
            int id = LibraryTreeNodeBaseData == null ? 0 : LibraryTreeNodeBaseData.Id;
            string title = Title == null ? string.Empty : Title.Trim();
            return string.Format("{0}{1}_{2}", Constants.SORTING_TAG_VIDEO_PREFIX, title, id); 
        }
        #endregion LibraryTreeNodeViewModel

        #region Others
        /// <summary>
        /// retry is passed unchanged to AddToDownloadQueue. The cast throws InvalidCastException if
        /// the base data is not a LibraryVideo, and a null ParentController throws
        /// NullReferenceException.
        /// </summary>
        public void StartDownload(bool retry)
        {
            LibraryVideo libraryVideo = (LibraryVideo)LibraryTreeNodeBaseData;
            _parentController.AddToDownloadQueue(libraryVideo.Id,retry);
        }

        /// <summary>
        /// Cancels by video Id through the same controller, with the same preconditions as
        /// StartDownload.
        /// </summary>
        public void CancelDownload()
        {
            LibraryVideo libraryVideo = (LibraryVideo)LibraryTreeNodeBaseData;
            _parentController.CancelDownloadJob(libraryVideo.Id);
        }
        #endregion Others
    }
}
