using ElvaRia.Library.DownloadService.Client;
using System.Collections.ObjectModel;
using System.ComponentModel;

namespace ElvaRia.Library.DownloadService.Ui.Logic
{
	/// <summary>
	/// List of video view models shown to the user, plus the client collection they came from.
	/// </summary>
	public class RecordItemCollectionViewModel : INotifyPropertyChanged, IDataErrorInfo
	{
		private ObservableCollection<RecordItemViewModel> items;
		
		private RecordItemCollection recordItemCollection;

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

		public ObservableCollection<RecordItemViewModel> Items
		{
			get
			{
				return items;
			}
			set
			{
				// Replacing the whole collection raises "Items" so bindings reattach. Adding or
				// removing entries is reported by the ObservableCollection itself.
				if (items != value)
				{
					items = value;
					OnPropertyChanged("Items");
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

		/// <summary>
		/// Creating the list here means Items is never null unless a caller assigns null. Derived
		/// constructors, such as the sample data, rely on this to call Items.Add.
		/// </summary>
		public RecordItemCollectionViewModel()
        {
			items = new ObservableCollection<RecordItemViewModel>();
        }
    }
}
