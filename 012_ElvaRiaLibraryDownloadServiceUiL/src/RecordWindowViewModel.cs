using System.ComponentModel;

namespace ElvaRia.Library.DownloadService.Ui.Logic
{
	/// <summary>
	/// Window-level model with no properties of its own. It only provides change notification and
	/// validation that never reports an error.
	/// </summary>
	public class RecordWindowViewModel : INotifyPropertyChanged, IDataErrorInfo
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
	}
}
