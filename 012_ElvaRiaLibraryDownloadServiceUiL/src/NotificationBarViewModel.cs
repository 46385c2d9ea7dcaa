/*
 * Holds the bindable state of a notification bar: a caption and its margin, visibility flags for
 * the back, notification and error icons, a nested indicator view model, and the details of an
 * error to show. Every settable property except ApplicationName keeps a private field and raises
 * PropertyChanged with its own name, but only when the new value differs. A bound view therefore
 * refreshes on real changes and not on repeated writes. The IDataErrorInfo members report no
 * errors, and the constructor fills in the caption.
 */
using System.ComponentModel;
using System.Windows;

namespace ElvaRia.Library.DownloadService.Ui.Logic
{
	public class NotificationBarViewModel : INotifyPropertyChanged, IDataErrorInfo
	{
		private bool itemAvailable;
		private string _caption;
        private Thickness _captionMargin;

        private bool _backIconVisible;

		private bool _notificationIconVisible;
		private RecordItemCollectionIndicatorViewModel _notificationIndicator;

		private bool _errorIconVisible;
		private ErrorDialogs.ErrorDialogFormTypes _typeErrorDialogForm;

		/// <summary>
		/// Error code, title and article link start empty rather than null, while the message
		/// starts with a generic text, so a bound error view has text to show before any error
		/// details are set.
		/// </summary>
		private string _errorCode = string.Empty;
		private string _errorTitle = string.Empty;
		private string _errorMessage = "A communication error has occurred.";
		private string _urlKnowledgeBaseArticle = string.Empty;
		private string _appName;
		#region INotifyPropertyChanged members

		/// <summary>
		/// Raised through OnPropertyChanged with literal property names, so renaming a property
		/// means changing its string too, or bound views stop refreshing.
		/// </summary>
		public event PropertyChangedEventHandler PropertyChanged;

		/// <summary>
		/// I am the default implementation of the OnPropertyChanged() method.  I make
		/// sure that my caller's event is valid before calling it, using the "?." operator.
		/// </summary>
		/// <param name="propertyName">
		/// The name of the property that the listening
		/// PropertyChanged event handler will receive.
		/// </param>
		protected virtual void OnPropertyChanged(string propertyName)
		{
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		}
		#endregion

		#region IDataErrorInfo members

		/// <summary>
		/// Returning null from both IDataErrorInfo members tells binding validation there is no
		/// error on the object or on any property.
		/// </summary>
		public string Error
		{ get { return null; } }

		public string this[string columnName]
		{ get { return null; } }
		#endregion

		#region Properties

		public bool ItemAvailable
		{
			get
			{
				return itemAvailable;
			}
			set
			{
				if (itemAvailable != value)
				{
					itemAvailable = value;
					OnPropertyChanged("ItemAvailable");
				}
			}
		}

		public string Caption
		{
            get
            {
                return _caption;
            }
            set
            {
                // Strings compare by value here, so writing an equal string raises no
                // notification.
                if (_caption != value)
                {
                    _caption = value;
                    OnPropertyChanged("Caption");
                }
            }
        }

        public Thickness CaptionMargin
        {
            get
            {
                return _captionMargin;
            }
            set
            {
                // Thickness compares all four sides, so only a change to at least one side
                // triggers a notification.
                if (_captionMargin != value)
                {
                    _captionMargin = value;
                    OnPropertyChanged("CaptionMargin");
                }
            }
        }

        public bool BackIconVisible
        {
            get
            {
                return _backIconVisible;
            }
            set
            {
                if (_backIconVisible != value)
                {
                    _backIconVisible = value;
                    OnPropertyChanged("BackIconVisible");
                }
            }
        }

		public bool NotificationIconVisible
		{
			get
			{
				return _notificationIconVisible;
			}
			set
			{
				if (_notificationIconVisible != value)
				{
					_notificationIconVisible = value;
					OnPropertyChanged("NotificationIconVisible");
				}
			}
		}

		public RecordItemCollectionIndicatorViewModel NotificationIndicator
		{
			get
			{
				return _notificationIndicator;
			}
			set
			{
				// This is a reference comparison, so assigning the same indicator again raises
				// nothing. Changes inside the indicator are announced by its own PropertyChanged,
				// not by this class.
				if (_notificationIndicator != value)
				{
					_notificationIndicator = value;
					OnPropertyChanged("NotificationIndicator");
				}
			}
		}

		public bool ErrorIconVisible
		{
			get
			{
				return _errorIconVisible;
			}
			set
			{
				if (_errorIconVisible != value)
				{
					_errorIconVisible = value;
					OnPropertyChanged("ErrorIconVisible");
				}
			}
		}

		public string ErrorCode
		{
			get
			{
				return _errorCode;
			}
			set
			{
				if (_errorCode != value)
				{
					_errorCode = value;
					OnPropertyChanged("ErrorCode");
				}
			}
		}

		public string ErrorTitle
		{
			get
			{
				return _errorTitle;
			}
			set
			{
				if (_errorTitle != value)
				{
					_errorTitle = value;
					OnPropertyChanged("ErrorTitle");
				}
			}
		}

		public string ErrorMessage
		{
			get
			{
				return _errorMessage;
			}
			set
			{
				if (_errorMessage != value)
				{
					_errorMessage = value;
					OnPropertyChanged("ErrorMessage");
				}
			}
		}

		public ErrorDialogs.ErrorDialogFormTypes TypeErrorDialogForm
		{
			get
			{
				return _typeErrorDialogForm;
			}
			set
			{
				if (_typeErrorDialogForm != value)
				{
					_typeErrorDialogForm = value;
					OnPropertyChanged("TypeErrorDialogForm");
				}
			}
		}

		public string URLKnowledgeBaseArticle
		{
			get
			{
				return _urlKnowledgeBaseArticle;
			}
			set
			{
				if (_urlKnowledgeBaseArticle != value)
				{
					_urlKnowledgeBaseArticle = value;
					OnPropertyChanged("URLKnowledgeBaseArticle");
				}
			}
		}

		public string ApplicationName
		{
			get
			{
				return _appName;
			}
			set
			{
				// This setter stores the name without raising PropertyChanged.
				if (_appName != value)
				{
					_appName = value;
				}
			}
		}
		#endregion Properties

		/// <summary>
		/// Only the caption gets a value here: the visibility flags start false and the indicator
		/// stays null until it is assigned.
		/// </summary>
		public NotificationBarViewModel()
		{
			_caption = "ElvaRia Library Server";
		}

	}
}
