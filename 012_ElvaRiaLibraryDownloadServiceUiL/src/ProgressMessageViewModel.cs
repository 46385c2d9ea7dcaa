using System;
using System.ComponentModel;
using System.Windows;

namespace ElvaRia.Library.DownloadService.Ui.Logic
{
	/// <summary>
	/// Shared progress and status text. The status-bar sample derives from it.
	/// </summary>
	public class ProgressMessageViewModel : INotifyPropertyChanged, IDataErrorInfo
	{
		private int progress;
		private string message;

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

		public int Progress
		{
			get
			{
				return progress;
			}
			set
			{
				// Any int is accepted, with no range check. Callers must keep it within the range
				// the bound progress bar expects.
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
		#endregion

	}
}
