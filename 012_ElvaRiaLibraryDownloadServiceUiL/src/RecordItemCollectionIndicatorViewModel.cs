/*
 * Turns a count of new items into the message text, number string and font size that a badge
 * indicator shows. Setting Number raises its own notification and then calls UpdateDisplay.
 * UpdateDisplay writes DisplayNumber, NumberDisplayFontSize and Message through their setters, so
 * each raises a notification only when it changes. UpdateDisplay does not read ShowNumber, Option
 * or RecordItemCollection, which are plain notifying properties.
 */
using ElvaRia.Library.DownloadService.Client;
using System.ComponentModel;

namespace ElvaRia.Library.DownloadService.Ui.Logic
{
	public enum RecordItemCollectionIndicatorOptions
	{
		None,
		MediaStore
	}

	public class RecordItemCollectionIndicatorViewModel : INotifyPropertyChanged
	{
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
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		}
		#endregion

		#region Field Variables

		/// <summary>
		/// Counts above this, that is 100 or more, keep the plural message but get font size 8
		/// instead of 9.
		/// </summary>
		private const int NUMBER_LIMIT = 99;

		private bool showNumber;
		private int number;
		private string displayNumber;
		private string message;
		/// <summary>
		/// Matches the 9 that UpdateDisplay uses for counts up to the limit.
		/// </summary>
		private double _fontSize = 9.0;
		private RecordItemCollectionIndicatorOptions option;
		private RecordItemCollection recordItemCollection;
		#endregion

		#region Properties
		public bool ShowNumber
		{
			get
			{
				return showNumber;
			}
			set
			{
				if (showNumber != value)
				{
					showNumber = value;
					OnPropertyChanged("ShowNumber");
				}
			}
		}
		public int Number
		{
			get
			{
				return number;
			}
			set
			{
				// UpdateDisplay runs only on a change. On a new instance Number is already 0, so
				// setting it to 0 leaves DisplayNumber and Message null.
				if (number != value)
				{
					number = value;
					OnPropertyChanged("Number");

					UpdateDisplay(number);
				}
			}
		}

		public string DisplayNumber
		{
			get
			{
				return displayNumber;
			}
			set
			{
				if (displayNumber != value)
				{
					displayNumber = value;
					OnPropertyChanged("DisplayNumber");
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

		public double NumberDisplayFontSize
		{
			get
			{
				return _fontSize;
			}
			set
			{
				if (_fontSize != value)
				{
					_fontSize = value;
					OnPropertyChanged("NumberDisplayFontSize");
				}
			}
		}

		public RecordItemCollectionIndicatorOptions Option
		{
			get
			{
				return option;
			}
			set
			{
				if (option != value)
				{
					option = value;
					OnPropertyChanged("Option");
				}
			}
		}

		public RecordItemCollection RecordItemCollection
		{
			get
			{
				return recordItemCollection;
			}
			set
			{
				if (recordItemCollection != value)
				{
					recordItemCollection = value;
					OnPropertyChanged("RecordItemCollection");
				}
			}
		}

		#endregion


		public RecordItemCollectionIndicatorViewModel()
		{

		}

		/// <summary>
		/// Example: 150 gives DisplayNumber "150", font 8 and "150 new videos available.". An input
		/// of -3 gives "0" and "No new video available.", while the Number property itself stays
		/// -3, because only the parameter copy is reset.
		/// </summary>
		private void UpdateDisplay(int number)
		{
			string msg = null;
			double fontSize = 9;

			if (number <= 0)
			{
				msg = "No new video available.";
				number = 0;
			}
			else if (number == 1)
			{
				msg = "1 new video available.";
			}
			else if (number <= NUMBER_LIMIT)
			{
				msg = string.Format("{0} new videos available.", number);
			}
			else
			{
				msg = string.Format("{0} new videos available.", number);
				fontSize = 8;
			}

			DisplayNumber = number.ToString();
			NumberDisplayFontSize = fontSize;
			Message = msg;
		}
	}
}
