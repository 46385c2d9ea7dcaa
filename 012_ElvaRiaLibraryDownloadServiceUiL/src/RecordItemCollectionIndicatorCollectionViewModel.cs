using System.Collections.ObjectModel;
using System.ComponentModel;

namespace ElvaRia.Library.DownloadService.Ui.Logic
{
	/// <summary>
	/// A list of collection badges.
	/// </summary>
	public class RecordItemCollectionIndicatorCollectionViewModel : INotifyPropertyChanged
	{
		private ObservableCollection<RecordItemCollectionIndicatorViewModel> items;

		#region INotifyPropertyChanged members

		public event PropertyChangedEventHandler PropertyChanged;

		protected virtual void OnPropertyChanged(string propertyName)
		{
			PropertyChanged?.Invoke(this, new PropertyChangedEventArgs(propertyName));
		}
		#endregion

		public ObservableCollection<RecordItemCollectionIndicatorViewModel> Items
		{
			get
			{
				return items;
			}
			set
			{
				if (items != value)
				{
					items = value;
					OnPropertyChanged("Items");
				}
			}
		}

		/// <summary>
		/// Items exists from the start, so derived constructors such as the sample data can add to it.
		/// </summary>
		public RecordItemCollectionIndicatorCollectionViewModel()
		{
			items = new ObservableCollection<RecordItemCollectionIndicatorViewModel>();
		}
	}
}
