/*
 * Holds the bindable state for a deletion screen as a tree. MainViewViewModel owns a
 * RecordListCollectionViewViewModel, whose collection holds RecordListViewViewModel lists. Each
 * list holds RecordViewViewModel rows, and each row holds ChapterViewViewModel children. Every
 * property setter compares the new value with the stored one and calls OnPropertyChanged with the
 * property's name only when they differ, so assigning an equal value raises nothing. Most texts
 * and sections are paired with a Visibility property that the constructors preset and callers
 * switch. MainViewViewModel also takes error and notification text through two interfaces whose
 * setters derive the matching visibility from the text.
 */
using ElvaRia.Upload.Components;
using System.Windows.Input;
using System.Windows;

namespace ElvaRia.Upload.Forms.BinaryContentDeletion
{
    /// <summary>
    /// Groups the record lists that are shown together and tracks which list type is selected.
    /// MainViewViewModelController subscribes to its PropertyChanged and reacts only to
    /// SelectedListView.
    /// </summary>
    internal class RecordListCollectionViewViewModel : ViewModelBase
    {
        #region Field

        /// <summary>
        /// Holds the enum's default value until a caller assigns a selection. The controller sets
        /// it to Deleted after adding its lists.
        /// </summary>
        RecordListViewTypes selectedListView;
        System.Collections.ObjectModel.ObservableCollection<RecordListViewViewModel> recordListViewViewModels;



        #endregion


        #region Constructor

        /// <summary>
        /// Creating the collection here lets callers Add lists right after construction without
        /// assigning one first, as MainViewViewModelController does.
        /// </summary>
        public RecordListCollectionViewViewModel()
        {
            recordListViewViewModels = new System.Collections.ObjectModel.ObservableCollection<RecordListViewViewModel>();
        }

        #endregion


        #region Properties

        /// <summary>
        /// The setter is the only path that notifies listeners. Writing the backing field directly
        /// would skip the controller's retry button update.
        /// </summary>
        public RecordListViewTypes SelectedListView
        {
            get
            {
                return selectedListView;
            }


            set
            {
                // Equal enum values stop here, so selecting the list that is already selected
                // raises no PropertyChanged and triggers no update in the controller.
                if (selectedListView != value)
                {
                    selectedListView = value;
                    OnPropertyChanged("SelectedListView");
                }
            }
        }

        /// <summary>
        /// Adding or removing lists raises the collection's own change events, not this property's.
        /// Only assigning a different collection instance notifies for RecordListViewViewModels.
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<RecordListViewViewModel> RecordListViewViewModels
        {
            get
            {
                return recordListViewViewModels;
            }


            set
            {
                // Collections compare by reference, so assigning the same instance again raises
                // nothing, even if its contents changed.
                if (recordListViewViewModels != value)
                {
                    recordListViewViewModels = value;
                    OnPropertyChanged("RecordListViewViewModels");
                }
            }
        }

        #endregion
    }


    /// <summary>
    /// Represents one record list for a single RecordListViewTypes value, with a title, its record
    /// rows and a message that can be shown in their place.
    /// </summary>
    internal class RecordListViewViewModel : ViewModelBase
    {
        #region Fields

        /// <summary>
        /// Set by whoever builds the list; it tells which list kind this instance shows.
        /// </summary>
        RecordListViewTypes recordListViewType;
        string recordListViewTitle;
        System.Collections.ObjectModel.ObservableCollection<RecordViewViewModel> recordViewViewModels;
        Visibility recordViewViewModelsVisibility;
        string recordListMessage;
        Visibility recordListMessageVisibility;
        #endregion


        #region Constructor

        /// <summary>
        /// A new list starts with its rows visible and its message collapsed. Nothing here keeps
        /// the two visibilities opposite, so a caller that shows the message must collapse the rows
        /// itself if only one should appear.
        /// </summary>
        public RecordListViewViewModel()
        {
            recordViewViewModels = new System.Collections.ObjectModel.ObservableCollection<RecordViewViewModel>();


            recordViewViewModelsVisibility = System.Windows.Visibility.Visible;
            recordListMessageVisibility = System.Windows.Visibility.Collapsed;
        }

        #endregion


        #region Properties

        public RecordListViewTypes RecordListViewType
        {
            get
            {
                return recordListViewType;
            }


            set
            {
                if (recordListViewType != value)
                {
                    recordListViewType = value;
                    OnPropertyChanged("RecordListViewType");
                }
            }
        }


        /// <summary>
        /// String != compares contents, so setting an equal text held in another string instance
        /// raises no notification.
        /// </summary>
        public string RecordListViewTitle
        {
            get
            {
                return recordListViewTitle;
            }


            set
            {
                if (recordListViewTitle != value)
                {
                    recordListViewTitle = value;
                    OnPropertyChanged("RecordListViewTitle");
                }
            }
        }


        /// <summary>
        /// Replacing the collection notifies bindings. Adding rows to the current collection is
        /// reported by the collection itself.
        /// </summary>
        public System.Collections.ObjectModel.ObservableCollection<RecordViewViewModel> RecordViewViewModels
        {
            get
            {
                return recordViewViewModels;
            }
            set
            {
                if (recordViewViewModels != value)
                {
                    recordViewViewModels = value;
                    OnPropertyChanged("RecordViewViewModels");
                }
            }
        }

        /// <summary>
        /// Controls whether the rows are displayed; the constructor sets it to Visible.
        /// </summary>
        public Visibility RecordViewViewModelsVisibility
        {
            get
            {
                return recordViewViewModelsVisibility;
            }
            set
            {
                if (recordViewViewModelsVisibility != value)
                {
                    recordViewViewModelsVisibility = value;
                    OnPropertyChanged("RecordViewViewModelsVisibility");
                }
            }
        }

        /// <summary>
        /// The text is independent of RecordListMessageVisibility, so changing it does not show or
        /// hide anything.
        /// </summary>
        public string RecordListMessage
        {
            get
            {
                return recordListMessage;
            }
            set
            {
                if (recordListMessage != value)
                {
                    recordListMessage = value;
                    OnPropertyChanged("RecordListMessage");
                }
            }
        }

        /// <summary>
        /// Starts Collapsed, and switching it to Visible is what reveals RecordListMessage.
        /// </summary>
        public Visibility RecordListMessageVisibility
        {
            get
            {
                return recordListMessageVisibility;
            }
            set
            {
                if (recordListMessageVisibility != value)
                {
                    recordListMessageVisibility = value;
                    OnPropertyChanged("RecordListMessageVisibility");
                }
            }
        }

        #endregion
    }



    /// <summary>
    /// Represents one record row. It holds the row's category, id and title, status and error
    /// texts, deletion commands and progress, and chapter children, plus a switch between an
    /// expander layout and a normal layout.
    /// </summary>
    internal class RecordViewViewModel : ViewModelBase
    {
        #region Fields

        string categoryTitle;
        /// <summary>
        /// The record id is kept as text, unlike the int id in RecordResultData.
        /// </summary>
        string id;
        string title;

        /// <summary>
        /// Each message field below pairs with a Visibility field. The setters do not link them, so
        /// text and visibility must be set separately.
        /// </summary>
        string generalMessage;
        System.Windows.Visibility generalMessageVisibility;

        /// <summary>
        /// Both command fields stay null until a caller assigns them; the constructor sets neither.
        /// </summary>
        System.Windows.Input.ICommand deleteCommand;
        System.Windows.Visibility deleteCommandVisibility;
        
        string errorMessage;
        System.Windows.Visibility errorMessageVisibility;

        /// <summary>
        /// No range is enforced here; any integer a caller sets is stored and announced.
        /// </summary>
        int deletionProgress;
        System.Windows.Visibility deletionProgressVisibility;


        /// <summary>
        /// The field name differs from the property name; notifications use the property name
        /// ChapterViewViewModels.
        /// </summary>
        System.Collections.ObjectModel.ObservableCollection<ChapterViewViewModel> chapterViewViewModelss;
        System.Windows.Visibility chapterViewViewModelsVisibility;

        /// <summary>
        /// expanderViewVisibility and normalViewVisibility choose between two layouts of the same
        /// row; the constructor shows the normal one.
        /// </summary>
        System.Windows.Visibility expanderViewVisibility;
        System.Windows.Visibility normalViewVisibility;

        System.Windows.Input.ICommand requestDeleteSingleRecordCommand;
        string requestDeleteSingleRecordCommandToolTip;

        /// <summary>
        /// Flag for a single-record deletion in progress; the class itself never reads it.
        /// </summary>
        bool singleDeletionProcessing;

        RecordModel recordModel;

        #endregion


        #region Constructor

        /// <summary>
        /// A new row starts with chapters empty and hidden, progress shown, general and error
        /// messages hidden, the normal layout shown and the expander hidden.
        /// deleteCommandVisibility is not assigned, so it keeps the enum's zero value, which for
        /// System.Windows.Visibility is Visible.
        /// </summary>
        public RecordViewViewModel()
        {
            chapterViewViewModelsVisibility = System.Windows.Visibility.Collapsed;
            chapterViewViewModelss = new System.Collections.ObjectModel.ObservableCollection<ChapterViewViewModel>();



            deletionProgressVisibility = System.Windows.Visibility.Visible;


            errorMessageVisibility = System.Windows.Visibility.Collapsed;


            expanderViewVisibility = System.Windows.Visibility.Collapsed;


            generalMessageVisibility = System.Windows.Visibility.Collapsed;


            normalViewVisibility = System.Windows.Visibility.Visible;
        }

        #endregion


        #region Properties

        public string CategoryTitle
        {
            get
            {
                return categoryTitle;
            }
            set
            {
                if (categoryTitle != value)
                {
                    categoryTitle = value;
                    OnPropertyChanged("CategoryTitle");
                }
            }
        }

        /// <summary>
        /// Changing Id from null to a value, or from a value to null, counts as a change and
        /// notifies.
        /// </summary>
        public string Id
        {
            get
            {
                return id;
            }
            set
            {
                if (id != value)
                {
                    id = value;
                    OnPropertyChanged("Id");
                }
            }
        }

        public string Title
        {
            get
            {
                return title;
            }
            set
            {
                if (title != value)
                {
                    title = value;
                    OnPropertyChanged("Title");
                }
            }
        }


        public string GeneralMessage
        {
            get
            {
                return generalMessage;
            }


            set
            {
                if (generalMessage != value)
                {
                    generalMessage = value;
                    OnPropertyChanged("GeneralMessage");
                }
            }
        }

        public System.Windows.Visibility GeneralMessageVisibility
        {
            get
            {
                return generalMessageVisibility;
            }


            set
            {
                if (generalMessageVisibility != value)
                {
                    generalMessageVisibility = value;
                    OnPropertyChanged("GeneralMessageVisibility");
                }
            }
        }


        /// <summary>
        /// Commands compare by reference: assigning the same instance again raises nothing, while a
        /// different instance always notifies.
        /// </summary>
        public System.Windows.Input.ICommand DeleteCommand
        {
            get
            {
                return deleteCommand;
            }


            set
            {
                if (deleteCommand != value)
                {
                    deleteCommand = value;
                    OnPropertyChanged("DeleteCommand");
                }
            }
        }

        public System.Windows.Visibility DeleteCommandVisibility
        {
            get
            {
                return deleteCommandVisibility;
            }


            set
            {
                if (deleteCommandVisibility != value)
                {
                    deleteCommandVisibility = value;
                    OnPropertyChanged("DeleteCommandVisibility");
                }
            }
        }



        public string ErrorMessage
        {
            get
            {
                return errorMessage;
            }


            set
            {
                if (errorMessage != value)
                {
                    errorMessage = value;
                    OnPropertyChanged("ErrorMessage");
                }
            }
        }

        public System.Windows.Visibility ErrorMessageVisibility
        {
            get
            {
                return errorMessageVisibility;
            }


            set
            {
                if (errorMessageVisibility != value)
                {
                    errorMessageVisibility = value;
                    OnPropertyChanged("ErrorMessageVisibility");
                }
            }
        }

        /// <summary>
        /// Equal integers skip the notification, so reporting the same progress twice, for example
        /// 40 then 40, notifies only once.
        /// </summary>
        public int DeletionProgress
        {
            get
            {
                return deletionProgress;
            }


            set
            {
                if (deletionProgress != value)
                {
                    deletionProgress = value;
                    OnPropertyChanged("DeletionProgress");
                }
            }
        }

        public System.Windows.Visibility DeletionProgressVisibility
        {
            get
            {
                return deletionProgressVisibility;
            }


            set
            {
                if (deletionProgressVisibility != value)
                {
                    deletionProgressVisibility = value;
                    OnPropertyChanged("DeletionProgressVisibility");
                }
            }
        }


        public System.Collections.ObjectModel.ObservableCollection<ChapterViewViewModel> ChapterViewViewModels
        {
            get
            {
                return chapterViewViewModelss;
            }
            set
            {
                if (chapterViewViewModelss != value)
                {
                    chapterViewViewModelss = value;
                    OnPropertyChanged("ChapterViewViewModels");
                }
            }
        }

        /// <summary>
        /// Starts Collapsed, so chapter children stay hidden until a caller shows them, even when
        /// the collection has items.
        /// </summary>
        public System.Windows.Visibility ChapterViewViewModelsVisibility
        {
            get
            {
                return chapterViewViewModelsVisibility;
            }
            set
            {
                if (chapterViewViewModelsVisibility != value)
                {
                    chapterViewViewModelsVisibility = value;
                    OnPropertyChanged("ChapterViewViewModelsVisibility");
                }
            }
        }

        public System.Windows.Visibility ExpanderViewVisibility
        {
            get
            {
                return expanderViewVisibility;
            }
            set
            {
                if (expanderViewVisibility != value)
                {
                    expanderViewVisibility = value;
                    OnPropertyChanged("ExpanderViewVisibility");
                }
            }
        }

        public System.Windows.Visibility NormalViewVisibility
        {
            get
            {
                return normalViewVisibility;
            }


            set
            {
                if (normalViewVisibility != value)
                {
                    normalViewVisibility = value;
                    OnPropertyChanged("NormalViewVisibility");
                }
            }
        }

        /// <summary>
        /// A second command, separate from DeleteCommand, with its own tooltip text below; each is
        /// assigned independently.
        /// </summary>
        public System.Windows.Input.ICommand RequestDeleteSingleRecordCommand
        {
            get
            {
                return requestDeleteSingleRecordCommand;
            }


            set
            {
                if (requestDeleteSingleRecordCommand != value)
                {
                    requestDeleteSingleRecordCommand = value;
                    OnPropertyChanged("RequestDeleteSingleRecordCommand");
                }
            }
        }

        public string RequestDeleteSingleRecordCommandToolTip
        {
            get
            {
                return requestDeleteSingleRecordCommandToolTip;
            }


            set
            {
                if (requestDeleteSingleRecordCommandToolTip != value)
                {
                    requestDeleteSingleRecordCommandToolTip = value;
                    OnPropertyChanged("RequestDeleteSingleRecordCommandToolTip");
                }
            }
        }

        /// <summary>
        /// Changes raise SingleDeletionProcessing notifications for bindings; nothing in the class
        /// derives other state from the flag.
        /// </summary>
        public bool SingleDeletionProcessing
        {
            get
            {
                return singleDeletionProcessing;
            }
            set
            {
                if (singleDeletionProcessing != value)
                {
                    singleDeletionProcessing = value;
                    OnPropertyChanged("SingleDeletionProcessing");
                }
            }
        }

        /// <summary>
        /// Holds the underlying RecordModel for this row. Any different instance notifies, even one
        /// with the same content.
        /// </summary>
        public RecordModel RecordModel
        {
            get
            {
                return recordModel;
            }

            set
            {
                if (recordModel != value)
                {
                    recordModel = value;
                    OnPropertyChanged("RecordModel");
                }
            }
        }

        #endregion
    }


    /// <summary>
    /// Top-level view model of the screen. It carries three separate text channels, each with its
    /// own visibility: Message, NotificationMessage (fed through IDisplayer) and ErrorMessage (fed
    /// through IErrorMessageDisplayer).
    /// </summary>
    internal class MainViewViewModel : ViewModelBase, IErrorMessageDisplayer, ElvaRia.Upload.Components.IDisplayer
    {
        #region Constructor

        /// <summary>
        /// Builds the record list container up front. MainControlsViewViewModel,
        /// RootCategoryViewViewModel and CloseCommand stay null until MainViewViewModelController
        /// fills them, and all three message visibilities start Collapsed.
        /// </summary>
        public MainViewViewModel()
        {
            recordListCollectionViewViewModel = new RecordListCollectionViewViewModel();


            messageVisibility = System.Windows.Visibility.Collapsed;
            notificationMessageVisibility = System.Windows.Visibility.Collapsed;
            errorMessageVisibility = System.Windows.Visibility.Collapsed;
        }

        #endregion


        #region Fields

        /// <summary>
        /// message has no automatic visibility link. MainViewViewModelController copies
        /// MainModel.ProcessMessage into it.
        /// </summary>
        string message;
        Visibility messageVisibility;

        string errorMessage;
        string notificationMessage;

        Visibility notificationMessageVisibility;
        Visibility errorMessageVisibility;

        /// <summary>
        /// Records whether the close command could execute when the controller built this view
        /// model.
        /// </summary>
        bool closeCommandEnabled;

        MainControlsViewViewModel mainControlsViewViewModel;
        ICommand closeCommand;

        CategoryViewViewModel rootCategoryViewViewModel;

        RecordListCollectionViewViewModel recordListCollectionViewViewModel;

        #endregion


        #region IErrorMessageDisplayer Members

        /// <summary>
        /// Explicit interface member, reachable only through an IErrorMessageDisplayer reference.
        /// Its getter returns the same field as ErrorMessage.
        /// </summary>
        string IErrorMessageDisplayer.Message
        {
            get
            {
                return this.errorMessage;
            }
            set
            {
                // Visibility is derived from the text: null or empty gives Collapsed and anything
                // else gives Visible, so a message of a single space still shows the error area.
                Visibility mv = Visibility.Collapsed;


                if (!string.IsNullOrEmpty(value))
                {
                    mv = Visibility.Visible;
                }


                // Text is assigned before visibility, so when the area becomes visible the new
                // text is already in place; clearing with null empties the text and then hides it.
                this.ErrorMessage = value;
                this.ErrorMessageVisibility = mv;
            }
        }

        #endregion


        #region IDisplayer Members

        /// <summary>
        /// Same rule as the error channel, applied to NotificationMessage: for example "Done" shows
        /// the notification, while null or empty hides it.
        /// </summary>
        string ElvaRia.Upload.Components.IDisplayer.Message
        {
            get
            {
                return this.notificationMessage;
            }
            set
            {
                Visibility mv = Visibility.Collapsed;


                if (!string.IsNullOrEmpty(value))
                {
                    mv = Visibility.Visible;
                }


                this.NotificationMessage = value;
                this.NotificationMessageVisibility = mv;
            }
        }

        #endregion


        #region Properties

        /// <summary>
        /// Unlike the two interface channels, setting Message does not touch MessageVisibility,
        /// which stays Collapsed unless set elsewhere.
        /// </summary>
        public string Message
        {
            get
            {
                return message;
            }
            set
            {
                if (message != value)
                {
                    message = value;
                    OnPropertyChanged("Message");
                }
            }
        }

        public Visibility MessageVisibility
        {
            get
            {
                return messageVisibility;
            }
            set
            {
                if (messageVisibility != value)
                {
                    messageVisibility = value;
                    OnPropertyChanged("MessageVisibility");
                }
            }
        }

        /// <summary>
        /// Assigning ErrorMessage directly bypasses the visibility rule of
        /// IErrorMessageDisplayer.Message, so the error area stays hidden or shown as it was.
        /// </summary>
        public string ErrorMessage
        {
            get
            {
                return errorMessage;
            }
            set
            {
                if (errorMessage != value)
                {
                    errorMessage = value;
                    OnPropertyChanged("ErrorMessage");
                }
            }
        }

        /// <summary>
        /// Direct assignment likewise leaves NotificationMessageVisibility unchanged.
        /// </summary>
        public string NotificationMessage
        {
            get
            {
                return notificationMessage;
            }
            set
            {
                if (notificationMessage != value)
                {
                    notificationMessage = value;
                    OnPropertyChanged("NotificationMessage");
                }
            }
        }

        public Visibility NotificationMessageVisibility
        {
            get
            {
                return notificationMessageVisibility;
            }
            set
            {
                if (notificationMessageVisibility != value)
                {
                    notificationMessageVisibility = value;
                    OnPropertyChanged("NotificationMessageVisibility");
                }
            }
        }

        public Visibility ErrorMessageVisibility
        {
            get
            {
                return errorMessageVisibility;
            }
            set
            {
                if (errorMessageVisibility != value)
                {
                    errorMessageVisibility = value;
                    OnPropertyChanged("ErrorMessageVisibility");
                }
            }
        }

        /// <summary>
        /// The controller sets this once from CloseCommand.CanExecute when it builds the view
        /// model, and nothing in the controller recomputes it later.
        /// </summary>
        public bool CloseCommandEnabled
        {
            get
            {
                return closeCommandEnabled;
            }
            set
            {
                if (closeCommandEnabled != value)
                {
                    closeCommandEnabled = value;
                    OnPropertyChanged("CloseCommandEnabled");
                }
            }
        }

        /// <summary>
        /// The controller handles SelectedListView changes by writing RetryButtonVisibility on this
        /// object, so it must be set before the list selection changes.
        /// </summary>
        public MainControlsViewViewModel MainControlsViewViewModel
        {
            get
            {
                return mainControlsViewViewModel;
            }
            set
            {
                if (mainControlsViewViewModel != value)
                {
                    mainControlsViewViewModel = value;
                    OnPropertyChanged("MainControlsViewViewModel");
                }
            }
        }

        public ICommand CloseCommand
        {
            get
            {
                return closeCommand;
            }
            set
            {
                if (closeCommand != value)
                {
                    closeCommand = value;
                    OnPropertyChanged("CloseCommand");
                }
            }
        }

        /// <summary>
        /// Filled by the controller through CategoryViewViewModelController. It is null if that
        /// controller returns a different view model type.
        /// </summary>
        public CategoryViewViewModel RootCategoryViewViewModel
        {
            get
            {
                return rootCategoryViewViewModel;
            }
            set
            {
                if (rootCategoryViewViewModel != value)
                {
                    rootCategoryViewViewModel = value;
                    OnPropertyChanged("RootCategoryViewViewModel");
                }
            }
        }
        
        
        /// <summary>
        /// The controller adds three lists to this container and subscribes to its PropertyChanged.
        /// A replacement instance would carry neither the lists nor that subscription.
        /// </summary>
        public RecordListCollectionViewViewModel RecordListCollectionViewViewModel
        {
            get
            {
                return recordListCollectionViewViewModel;
            }
            set
            {
                if (recordListCollectionViewViewModel != value)
                {
                    recordListCollectionViewViewModel = value;
                    OnPropertyChanged("RecordListCollectionViewViewModel");
                }
            }
        }
        
        #endregion
    }
}
