/*
 * Holds the bindable state of one record item row: its cover image, texts, download progress and
 * message, which actions are enabled, the display option and the client RecordItem it stands for.
 * Each settable property keeps a private field and raises PropertyChanged with its own name only
 * when the value changes. The IDataErrorInfo members report no errors. The enum gives each display
 * mode two names, and the constructor enables Add and Ignore and picks the detail mode.
 */
using ElvaRia.Library.DownloadService.Client;
using System;
using System.ComponentModel;
using System.Windows.Media.Imaging;

namespace ElvaRia.Library.DownloadService.Ui.Logic
{
	/// <summary>
	/// ShowInfo and ShowProgress share the values of Detail (1) and Progress (2), so no comparison
	/// can tell an alias from its target, and a switch listing both as cases does not compile.
	/// </summary>
	public enum RecordItemViewModelOptions
	{
		None,
		Detail,
		Progress,
		ShowInfo = Detail,
		ShowProgress = Progress
	};

	public class RecordItemViewModel : INotifyPropertyChanged, IDataErrorInfo
	{
		#region Field Variables

		/// <summary>
		/// Compared by reference in its setter, so a newly built image with the same content still
		/// raises a notification.
		/// </summary>
		private BitmapImage coverImage;
		private string title;
		private string seriesName;
		private string description;
		private string requester;
		/// <summary>
		/// No range check is made, so any int is stored and announced as is.
		/// </summary>
		private int progress;
        private string message;
        private string extraMessage;
        private string _productName;
		private string _requesterMessage;
		private string _totalRequestText;

		private RecordItemViewModelOptions viewModelOption;

		private bool addEnabled;
		private bool ignoreEnabled;
        private RecordItem recordItem;
		private bool _cancelDownloadEnabled;
		/// <summary>
		/// Starts true while _cancelDownloadEnabled starts false, so cancel begins disabled yet
		/// marked as not performed.
		/// </summary>
		private bool _cancelDownloadNotPerformed = true;

		#endregion

		#region INotifyPropertyChanged members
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
			// Every setter passes its name as a literal string, so renaming a property means
			// changing that string too, or bound views stop updating.
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		}
		#endregion

		#region IDataErrorInfo members
		public string Error
		{
			get { return null; }
		}

		public string this[string columnName]
		{
			get { return null; }
		}

		#endregion

		#region Properties

		public BitmapImage CoverImage
		{
			get
			{
				return coverImage;
			}
			set
			{
				if (coverImage != value)
				{
					coverImage = value;
					OnPropertyChanged("CoverImage");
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

		public string SeriesName
		{
			get
			{
				return seriesName;
			}
			set
			{
				if (seriesName != value)
				{
					seriesName = value;
					OnPropertyChanged("SeriesName");
				}
			}
		}

		public string Description
		{
			get
			{
				return description;
			}
			set
			{
				if (description != value)
				{
					description = value;
					OnPropertyChanged("Description");
				}
			}
		}

		public string Requester
		{
			get
			{
				return requester;
			}
			set
			{
				if (requester != value)
				{
					requester = value;
					OnPropertyChanged("Requester");
				}
			}
		}
		public int Progress
		{
			get
			{
				return progress;
			}
			set
			{
				if (progress != value)
				{
					progress = value;
					OnPropertyChanged("Progress");
				}
			}
		}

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

		public string ExtraMessage
		{
			get
			{
				return extraMessage;
			}
			set
			{
				if (extraMessage != value)
				{
					extraMessage = value;
					OnPropertyChanged("ExtraMessage");
				}
			}
		}

		public string ProductName
        {
			get
			{
                return _productName;
			}
			set
			{
                if (_productName != value)
				{
                    _productName = value;
                    OnPropertyChanged("ProductName");
				}
			}
		}


		public string RequesterMessage
		{
			get { return _requesterMessage; }
			set
			{
				if(_requesterMessage != value)
				{ 
					_requesterMessage = value;
					OnPropertyChanged("RequesterMessage");
				}
			}
		}

		public string TotalRequestText
		{
			get { return _totalRequestText; }
			set
			{
				if(_totalRequestText != value)
                {
					_totalRequestText = value;
					OnPropertyChanged("TotalRequestText");
                }
			}
		}

		public RecordItemViewModelOptions ViewModelOption
		{
			get
			{
				return viewModelOption;
			}
			set
			{
				if (viewModelOption != value)
				{
					viewModelOption = value;
					OnPropertyChanged("ViewModelOption");
				}
			}
		}

		public bool AddEnabled
		{
			get
			{
				return addEnabled;
			}
			set
			{
				if (addEnabled != value)
				{
					addEnabled = value;
					OnPropertyChanged("AddEnabled");
				}
			}
		}
		public bool IgnoreEnabled
		{
			get
			{
				return ignoreEnabled;
			}
			set
			{
				if (ignoreEnabled != value)
				{
					ignoreEnabled = value;
					OnPropertyChanged("IgnoreEnabled");
				}
			}
		}

		public RecordItem RecordItem
		{
			get
            {
				return recordItem;
            }
			set
            {
				// This is a reference comparison on the client object, so changes inside the same
				// RecordItem are not announced here. Nothing in this class copies the RecordItem's
				// values into the display fields.
				if (recordItem != value)
                {
					recordItem = value;
					OnPropertyChanged("RecordItem");
                }
            }
		}

		public bool CancelDownloadEnabled
		{
			get
			{
				return _cancelDownloadEnabled;
			}
			set
			{
				if (_cancelDownloadEnabled != value)
				{
					_cancelDownloadEnabled = value;
					OnPropertyChanged("CancelDownloadEnabled");
				}
			}
		}

		public bool CancelDownloadNotPerformed
		{
			get
			{
				return _cancelDownloadNotPerformed;
			}
			set
			{
				if (_cancelDownloadNotPerformed != value)
				{
					_cancelDownloadNotPerformed = value;
					OnPropertyChanged("CancelDownloadNotPerformed");
				}
			}
		}

		#endregion

		/// <summary>
		/// Writes the fields directly rather than through the setters, so no PropertyChanged fires
		/// during construction, when no handler can be attached anyway.
		/// </summary>
		public RecordItemViewModel()
		{
			addEnabled = true;
			ignoreEnabled = true;
			viewModelOption = RecordItemViewModelOptions.Detail;
		}
	}
}
